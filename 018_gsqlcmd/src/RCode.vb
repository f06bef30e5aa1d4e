' Generates and checks a registration code that binds a product code to a licensee name and to
' this machine. Code combines the product number and product key with one-byte XOR sums of the
' licensee, the processor name, the system product name from the registry and the first Ethernet
' MAC address, and prints them as dashed digits. Verify accepts an exact match; otherwise it
' decodes the digits and compares only the product, key, licensee and system bytes.
Imports Microsoft.Win32

''' <summary>
''' Registration Code generator, verifier and storage.
''' </summary>
Friend NotInheritable Class RCode

   Private Sub New()
   End Sub

   Private Shared ReadOnly Property Processor() As String
      Get
         ' A missing registry key gives Nothing, which is normalized to empty so that the
         ' processor byte becomes 0.
         Dim value As String = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\CentralProcessor\0", "ProcessorNameString", ""))
         If value Is Nothing Then value = String.Empty
         Return value
      End Get
   End Property
   Private Shared ReadOnly Property System() As String
      Get
         Dim value As String = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\BIOS", "SystemProductName", ""))
         If value Is Nothing Then value = String.Empty
         Return value
      End Get
   End Property
   ''' <summary>
   ''' Uses the first Ethernet interface in enumeration order, or returns Nothing when there is none
   ''' or enumeration fails, in which case CalcCRC gives 0.
   ''' </summary>
   Private Shared ReadOnly Property MacAddress() As Byte()
      Get
         Dim allnic() As Global.System.Net.NetworkInformation.NetworkInterface
         Try
            allnic = Global.System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
         Catch ex As Global.System.Net.NetworkInformation.NetworkInformationException
            Return Nothing
         End Try
         If allnic Is Nothing Then
            Return Nothing
         ElseIf allnic.Length < 1 Then
            Return Nothing
         End If
         For Each nic As Global.System.Net.NetworkInformation.NetworkInterface In allnic
            If nic.NetworkInterfaceType = Global.System.Net.NetworkInformation.NetworkInterfaceType.Ethernet Then
               Return nic.GetPhysicalAddress().GetAddressBytes()
            End If
         Next
         Return Nothing
      End Get
   End Property

   Friend Shared Function Code(ByVal productCode As String, ByVal Licensee As String) As String
      Dim pc As New PCode(productCode)
      Dim key As Byte() = BitConverter.GetBytes(pc.Key)
      ' Byte layout: key bytes at 0, 1, 4 and 5; licensee at 2, processor at 3, system at 6 and
      ' MAC at 7. Verify relies on these positions.
      Dim b As Byte() = New Byte(7) {}
      b(0) = key(0)
      b(1) = key(1)
      b(2) = CalcCRC(Licensee)
      b(3) = CalcCRC(Processor)
      b(4) = key(2)
      b(5) = key(3)
      b(6) = CalcCRC(System)
      b(7) = CalcCRC(MacAddress)
      ' A three-digit product plus two ten-digit numbers make 23 digits. Dashes are inserted from
      ' the right so that earlier offsets do not move, giving groups of 5, 5, 5, 5 and 3.
      Return (pc.Product.ToString(Global.System.Globalization.CultureInfo.InvariantCulture).PadLeft(3, "0"c) & _
         BitConverter.ToUInt32(b, 0).ToString(Global.System.Globalization.CultureInfo.InvariantCulture).PadLeft(10, "0"c) & _
         BitConverter.ToUInt32(b, 4).ToString(Global.System.Globalization.CultureInfo.InvariantCulture).PadLeft(10, "0"c)). _
         Insert(20, "-").Insert(15, "-").Insert(10, "-").Insert(5, "-")
   End Function
   Public Shared Function Verify(ByVal productCode As String, ByVal regCode As String, ByVal Licensee As String) As Boolean
      Try
         If Code(productCode, Licensee) = regCode Then Return True
         ' A null regCode fails here with a NullReferenceException, and a short one fails in
         ' Substring with an ArgumentOutOfRangeException; both end in False.
         regCode = regCode.Replace("-", "")
         Dim prdc As Byte = Byte.Parse(regCode.Substring(0, 3), Global.System.Globalization.CultureInfo.InvariantCulture)
         Dim part1 As UInt32 = UInt32.Parse(regCode.Substring(3, 10), Global.System.Globalization.CultureInfo.InvariantCulture)
         Dim key32 As UInt32
         Dim licenseeCrc, systemCrc As Byte
         Dim part2 As UInt32 = UInt32.Parse(regCode.Substring(13, 10), Global.System.Globalization.CultureInfo.InvariantCulture)
         Dim a As Byte() = BitConverter.GetBytes(part1)
         Dim b As Byte() = BitConverter.GetBytes(part2)
         licenseeCrc = a(2)
         systemCrc = b(2)
         ' Key bytes 2 and 3 sit at positions 0 and 1 of the second number, so moving them back
         ' rebuilds the product key; the processor and MAC bytes are never read.
         a(2) = b(0)
         a(3) = b(1)
         key32 = BitConverter.ToUInt32(a, 0)

         Dim pc As New PCode(productCode)
         ' Each matching field sets one bit, so 15 means all four agree; a changed processor or
         ' network adapter does not fail this path.
         Dim result As Integer = If(prdc = pc.Product, 1, 0) + If(key32 = pc.Key, 2, 0) + If(licenseeCrc = CalcCRC(Licensee), 4, 0) + If(systemCrc = CalcCRC(System), 8, 0)
         If result = 15 Then
            Return True
         End If
      Catch ex As ArgumentException
      Catch ex As NullReferenceException
      Catch ex As InvalidCastException
      End Try
      Return False
   End Function
   Private Shared Function CalcCRC(ByVal s As String) As Byte
      Dim crc As Byte = 0
      If s IsNot Nothing Then
         ' Spaces are dropped and the remaining ASCII bytes are XORed, so "J Doe" and "JDoe" give
         ' the same byte.
         Dim bytes() As Byte = Global.System.Text.Encoding.ASCII.GetBytes(s.Replace(" ", ""))
         For i As Int32 = 0 To bytes.Length - 1
            crc = crc Xor bytes(i)
         Next
      End If
      Return crc
   End Function
   Private Shared Function CalcCRC(ByVal bytes() As Byte) As Byte
      Dim crc As Byte = 0
      If bytes IsNot Nothing Then
         For i As Int32 = 0 To bytes.Length - 1
            crc = crc Xor bytes(i)
         Next
      End If
      Return crc
   End Function

End Class
