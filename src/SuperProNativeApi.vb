' Declares the entry points of the native library sx32w.dll for reading and writing key memory
' cells, querying the key and managing licenses and license servers. A caller allocates one byte
' packet, formats and initializes it, then passes that same array to the later calls, so the
' packet carries state between them. Only RNBOsproEnumServer and RNBOsproCleanup take no packet.
' Every function but RNBOsproCleanup returns a Short status, and results come back through ByRef
' arguments or caller-allocated byte buffers.
Option Strict On
Option Explicit On

' SPRO api

Public Class SuperProNativeApi

  '*  Declaration for the non-encrypted symbols
  Public Declare Function RNBOsproFormatPacket Lib "sx32w.dll" (ByVal packet() As Byte, ByRef apiPacketSize As Integer) As Short
  Public Declare Function RNBOsproInitialize Lib "sx32w.dll" (ByVal packet() As Byte) As Short

  '* Decalaration for the encrypted symbols
  Public Declare Function RNBOsproGetFullStatus Lib "sx32w.dll" (ByVal packet() As Byte) As Short
  ''' <summary>
  ''' The four version parts come back as separate ByRef bytes, so each lies in 0 to 255.
  ''' </summary>
  Public Declare Function RNBOsproGetVersion Lib "sx32w.dll" (ByVal packet() As Byte, ByRef majVersion As Byte, ByRef minVersion As Byte, ByRef revision As Byte, ByRef osDrvrType As Byte) As Short
  Public Declare Function RNBOsproGetKeyType Lib "sx32w.dll" (ByVal packet() As Byte, ByRef keyFamily As Integer, ByRef keyFormFactor As Integer, ByRef memorySize As Integer) As Short
  Public Declare Function RNBOsproFindFirstUnit Lib "sx32w.dll" (ByVal packet() As Byte, ByVal developerID As Integer) As Short
  Public Declare Function RNBOsproFindNextUnit Lib "sx32w.dll" (ByVal packet() As Byte) As Short
  ''' <summary>
  ''' Read takes an Integer address, but RNBOsproWrite, RNBOsproOverwrite and RNBOsproActivate take
  ''' a Short one. Under Option Strict On an Integer address must be narrowed with CShort, which
  ''' throws OverflowException outside -32768 to 32767, so 40000 fails while 100 passes.
  ''' </summary>
  Public Declare Function RNBOsproRead Lib "sx32w.dll" (ByVal packet() As Byte, ByVal address As Integer, ByRef data As Integer) As Short
  Public Declare Function RNBOsproExtendedRead Lib "sx32w.dll" (ByVal packet() As Byte, ByVal address As Integer, ByRef data As Integer, ByRef accessCode As Byte) As Short
  Public Declare Function RNBOsproWrite Lib "sx32w.dll" (ByVal packet() As Byte, ByVal writePassword As Integer, ByVal address As Short, ByVal data As Integer, ByVal accessCode As Byte) As Short
  Public Declare Function RNBOsproOverwrite Lib "sx32w.dll" (ByVal packet() As Byte, ByVal writePassword As Integer, ByVal OverwritePassword1 As Integer, ByVal OverwritePassword2 As Integer, ByVal address As Short, ByVal datum As Integer, ByVal accessCode As Byte) As Short
  Public Declare Function RNBOsproDecrement Lib "sx32w.dll" (ByVal packet() As Byte, ByVal writePassword As Integer, ByVal address As Integer) As Short
  Public Declare Function RNBOsproActivate Lib "sx32w.dll" (ByVal packet() As Byte, ByVal writePassword As Integer, ByVal applicationPassword1 As Integer, ByVal applicationPassword2 As Integer, ByVal address As Short) As Short
  ''' <summary>
  ''' queryString and response are caller-allocated byte arrays whose size is given by length, and
  ''' response32 is a VB Long, which is 64 bits wide.
  ''' </summary>
  Public Declare Function RNBOsproQuery Lib "sx32w.dll" (ByVal packet() As Byte, ByVal address As Short, ByVal queryString() As Byte, ByVal response() As Byte, ByRef response32 As Long, ByVal length As Short) As Short
  Public Declare Function RNBOsproGetHardLimit Lib "sx32w.dll" (ByVal packet() As Byte, ByRef hardlimit As Integer) As Short
  ''' <summary>
  ''' The server name is written into a caller-owned byte array of bufferSize bytes that the caller
  ''' must decode. RNBOsproSetContactServer instead takes a String, which Declare marshals as a
  ''' null-terminated ANSI string by default.
  ''' </summary>
  Public Declare Function RNBOsproGetContactServer Lib "sx32w.dll" (ByVal packet() As Byte, ByVal serverName() As Byte, ByVal bufferSize As Integer) As Short
  Public Declare Function RNBOsproSetContactServer Lib "sx32w.dll" (ByVal packet() As Byte, ByVal serverName As String) As Short
  Public Declare Function RNBOsproGetSubLicense Lib "sx32w.dll" (ByVal packet() As Byte, ByVal cellAddress As Short) As Short
  Public Declare Function RNBOsproSetProtocol Lib "sx32w.dll" (ByVal packet() As Byte, ByVal protocolFlag As Short) As Short

  Public Declare Function RNBOsproSetHeartBeat Lib "sx32w.dll" (ByVal packet() As Byte, ByVal heartbeat As Integer) As Short
  Public Declare Function RNBOsproReleaseLicense Lib "sx32w.dll" (ByVal packet() As Byte, ByVal cellAddress As Short, ByRef numOfLic As Integer) As Short

  ''' <summary>
  ''' This takes no packet, so it does not use the state set up by RNBOsproFormatPacket and
  ''' RNBOsproInitialize, and it reports a count through the ByRef numOfServers.
  ''' </summary>
  Public Declare Function RNBOsproEnumServer Lib "sx32w.dll" (ByVal enumflag As Integer, ByVal developerID As Integer, ByVal serverBuffer() As Byte, ByRef numOfServers As Short) As Short
  Public Declare Function RNBOsproSetSharedLicense Lib "sx32w.dll" (ByVal packet() As Byte, ByVal shareMainLic As Short, ByVal shareSubLic As Short) As Short
  Public Declare Function RNBOsproGetKeyInfo Lib "sx32w.dll" (ByVal packet() As Byte, ByVal developerID As Integer, ByVal keyIndex As Short, ByVal keyBuffer() As Byte) As Short
  ''' <summary>
  ''' This takes no arguments, and its result is declared as the VariantType enumeration rather than
  ''' a Short status.
  ''' </summary>
  Public Declare Function RNBOsproCleanup Lib "sx32w.dll" () As VariantType
  Public Declare Function RNBOsproCheckTerminalService Lib "sx32w.dll" (ByVal packet() As Byte, ByVal termserv As Short) As Short

End Class
