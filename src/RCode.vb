Imports System.Globalization
Imports Microsoft.Win32
Imports System.Net.NetworkInformation

''' <summary>
''' Builds a registration code from the product code, the licensee name and this machine's details.
''' It also checks a given registration code against those same inputs.
''' </summary>
Friend NotInheritable Class RCode
#Region "Constructors"
    Private Sub New()
    End Sub

#End Region
#Region "Properties"
    Private Shared ReadOnly Property Processor() As String
        Get
            ' GetValue returns Nothing when the key is absent and returns "" when only the value
            ' is missing. Both cases end as an empty string, which CalcCRC turns into 0.
            Dim ret = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\CentralProcessor\0", "ProcessorNameString", ""))
            If ret Is Nothing Then
                ret = String.Empty
            End If
            Return ret
        End Get
    End Property

    Private Shared ReadOnly Property System() As String
        Get
            Dim ret = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\BIOS", "SystemProductName", ""))
            If ret Is Nothing Then
                ret = String.Empty
            End If
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Takes the first interface of type Ethernet in the order the system lists them. Nothing is
    ''' returned when there is no such interface or the query fails, and Nothing yields a check byte
    ''' of 0.
    ''' </summary>
    Private Shared ReadOnly Property MacAddress() As Byte()
        Get
            Dim netIfaces As NetworkInterface()
            Try
                netIfaces = NetworkInterface.GetAllNetworkInterfaces()
            Catch e As NetworkInformationException
                Return Nothing
            End Try
            If netIfaces Is Nothing Then Return Nothing
            If netIfaces.Length < 1 Then Return Nothing
            For Each iface As NetworkInterface In netIfaces
                If iface.NetworkInterfaceType = NetworkInterfaceType.Ethernet Then
                    Dim phAddress As PhysicalAddress = iface.GetPhysicalAddress()
                    Return phAddress.GetAddressBytes()
                End If
            Next
            Return Nothing
        End Get
    End Property

#End Region
#Region "Public Methods"
    ''' <summary>
    ''' Mixes the four little-endian bytes of the decoded product key with four one-byte XOR checks,
    ''' for 8 bytes in total. Key bytes go to positions 0, 1, 4 and 5 and the checks fill the rest.
    ''' </summary>
    Friend Shared Function Code(productCode As String, Licensee As String) As String
        Dim product = New PCode(productCode)
        Dim ar = BitConverter.GetBytes(product.Key)
        Dim komp = New Byte(7) {}
        komp(0) = ar(0)
        komp(1) = ar(1)
        komp(2) = CalcCRC(Licensee) 'Licensee
        komp(3) = CalcCRC(Processor) 'processor
        komp(4) = ar(2)
        komp(5) = ar(3)
        komp(6) = CalcCRC(System) 'system
        komp(7) = CalcCRC(MacAddress) 'MAC address
        ' Writes the product as 3 digits and each 4-byte half as a 10-digit UInt32, giving 23
        ' digits. For example, product 5 starts with "005".
        Dim s As String = (product.Product.ToString(CultureInfo.InvariantCulture).PadLeft(3, "0"c) & BitConverter.ToUInt32(komp, 0).ToString(CultureInfo.InvariantCulture).PadLeft(10, "0"c)) + BitConverter.ToUInt32(komp, 4).ToString(CultureInfo.InvariantCulture).PadLeft(10, "0"c)
        ' Dashes are inserted from the highest position down so the earlier offsets stay valid.
        ' The 23 digits become groups of 5-5-5-5-3.
        Return s.Insert(20, "-").Insert(15, "-").Insert(10, "-").Insert(5, "-")
    End Function

    ''' <summary>
    ''' An exact match with a freshly built code passes at once. Otherwise the code passes only if
    ''' the product, the key, the licensee check and the system check all match, so a different
    ''' processor or network adapter alone doesn't reject it.
    ''' </summary>
    Public Overloads Shared Function Verify(productCode As String, regCode As String, Licensee As String) As Boolean
        Try
            Dim cd = Code(productCode, Licensee)
            If cd = regCode Then Return True
            regCode = regCode.Replace("-", "")
            ' Substring throws ArgumentOutOfRangeException when fewer than 23 digits remain, and
            ' that is caught below as an ArgumentException.
            Dim productNumber = Byte.Parse(regCode.Substring(0, 3), CultureInfo.InvariantCulture)
            Dim key1 = UInt32.Parse(regCode.Substring(3, 10), CultureInfo.InvariantCulture)
            Dim key2 = UInt32.Parse(regCode.Substring(13, 10), CultureInfo.InvariantCulture)
            Dim komp = BitConverter.GetBytes(key1)
            Dim komp2 = BitConverter.GetBytes(key2)
            Dim crclic = komp(2)
            Dim crcsys = komp2(2)
            ' Bytes 0 and 1 of the second half are key bytes 2 and 3. If komp holds k0,k1,L,P and
            ' komp2 holds k2,k3,S,M, the result is k0,k1,k2,k3.
            komp(2) = komp2(0)
            komp(3) = komp2(1)
            Dim newKey1 = BitConverter.ToUInt32(komp, 0)
            Dim p = New PCode(productCode)
            Dim rc As Integer = 0
            ' Each match adds its own bit value (1, 2, 4 or 8), so only all four matches give 15.
            rc += (If(productNumber = p.Product, 1, 0)) + (If(newKey1 = p.Key, 2, 0)) + (If(crclic = CalcCRC(Licensee), 4, 0)) + (If(crcsys = CalcCRC(System), 8, 0))
            If rc = 15 Then Return True
        Catch e1 As ArgumentException
        Catch e3 As NullReferenceException
        Catch e4 As InvalidCastException
        End Try
        Return False
    End Function

#End Region
#Region "Private Methods"
    ''' <summary>
    ''' XORs the ASCII bytes with spaces removed, so "A B" and "AB" both give 0x41 Xor 0x42 = 3.
    ''' Nothing or an empty string gives 0.
    ''' </summary>
    Private Shared Function CalcCRC(s As String) As Byte
        Dim ret As Byte = 0
        If s Is Nothing Then Return ret
        Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(s.Replace(" ", ""))
        For i As Integer = 0 To bytes.Length - 1
            ret = CByte(ret Xor bytes(i))
        Next
        Return ret
    End Function

    Private Shared Function CalcCRC(bytes As Byte()) As Byte
        Dim ret As Byte = 0
        If bytes Is Nothing Then Return ret
        For i As Integer = 0 To bytes.Length - 1
            ret = CByte(ret Xor bytes(i))
        Next
        Return ret
    End Function

#End Region
End Class
