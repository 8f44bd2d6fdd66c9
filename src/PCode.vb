Imports System.Security.Cryptography

''' <summary>
''' Decodes a dashed product code into a product byte, two keys and a check byte. The constructor
''' parses at once, and IsCrcOk records whether the length and the check byte both matched.
''' </summary>
Class PCode
    Private _Product As Byte
    Private _Key1 As UInt32
    Private _Key2 As UInt32
    Private _CRC As Byte
    Private _IsCrcOk As Boolean

    Friend Sub New(value As String)
        _IsCrcOk = ParseCode(value)
    End Sub

    Friend ReadOnly Property IsCrcOk() As Boolean
        Get
            Return _IsCrcOk
        End Get
    End Property

    Friend ReadOnly Property Product() As Byte
        Get
            Return _Product
        End Get
    End Property

    Friend ReadOnly Property Key() As UInt32
        Get
            Return _Key1
        End Get
    End Property

    Private Function ParseCode(code As String) As Boolean
        If String.IsNullOrEmpty(Trim(code)) Then Return False
        code = code.Replace("-", "")
        ' After dashes are removed the layout is: characters 0-1 product, 2-8 Key1, 9-15 Key2 and
        ' 16-17 check byte.
        If code.Length <> 18 Then Return False
        Try
            _Product = CByte(Base32ToDec(code.Substring(0, 2)))
            _Key1 = Base32ToDec(code.Substring(2, 7))
            _Key2 = Base32ToDec(code.Substring(9, 7))
            ' CByte throws OverflowException for a decoded product or check value above 255, so
            ' the result is False.
            _CRC = CByte(Base32ToDec(code.Substring(16, 2)))
            ' CalcCRC drops the last two characters, so the check byte covers only the product and
            ' key digits.
            Return _CRC = CalcCRC(code)
        Catch e1 As ArgumentException
        Catch e2 As OverflowException
        Catch e3 As NullReferenceException
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Key1's four little-endian bytes followed by the product byte form a 5-byte input. The four
    ''' SHA-1 hash bytes starting at offset 1 must equal Key2.
    ''' </summary>
    Friend Function VerifyCode() As Boolean
        If Not _IsCrcOk Then Return False
        Dim productKey As Byte() = BitConverter.GetBytes(_Key1)
        ' Grows the array to five elements (upper bound 4) and keeps the four key bytes.
        ReDim Preserve productKey(4)
        productKey(4) = _Product
        Using sha As New SHA1CryptoServiceProvider()
            Dim hash As Byte() = sha.ComputeHash(productKey)
            If BitConverter.ToUInt32(hash, 1) <> _Key2 Then Return False
        End Using
        Return True
    End Function

    Private Shared Function CalcCRC(value As String) As Byte
        Dim ret As Byte = 0
        If value Is Nothing Then Return ret
        Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(value.Substring(0, value.Length - 2).Replace("-", ""))
        For i As Integer = 0 To bytes.Length - 1
            ret = CByte(ret Xor bytes(i))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Decodes digits from most significant to least with a 24-symbol alphabet, so "34" gives 1*24
    ''' + 2 = 26. A symbol outside the alphabet gives IndexOf -1, and seven digits can go past
    ''' UInt32's range. ParseCode's OverflowException catch handles both of these.
    ''' </summary>
    Private Shared Function Base32ToDec(value As String) As UInt32
        Const base32 As String = "2346789BCDFGHJKMPQRTVWXY"
        Dim ret As UInt32 = 0
        For i As Integer = 0 To value.Length - 1
            ret = ret * CType(base32.Length, UInt32)
            ret = ret + CType(base32.IndexOf(value(i)), UInt32)
        Next
        Return ret
    End Function
End Class
