' Declares Windows API entry points for disk space, sleeping, shell launching and the unlha32
' library, holds program-wide public state as module fields, and wraps file deletion so that
' failures go to Program_Check instead of propagating.
Imports System.IO

Partial Public Module ModuB

    ''' <summary>
    ''' Counts come back as 32-bit integers, so free bytes are the product of the three sizes, e.g.
    ''' 8 sectors × 512 bytes × 1000 free clusters = 4,096,000 bytes.
    ''' </summary>
    Public Declare Function GetDiskFreeSpace Lib "kernel32.dll" Alias "GetDiskFreeSpaceA" (ByVal lpRootPathName As String, ByRef lpSectorsPerCluster As Integer, ByRef lpBytesPerSector As Integer, ByRef lpNumberOfFreeClusters As Integer, ByRef lpTotalNumberOfClusters As Integer) As Integer
    ''' <summary>
    ''' Fills 64-bit byte totals directly, avoiding the cluster arithmetic and 32-bit limits of the
    ''' call above.
    ''' </summary>
    Public Declare Function GetDiskFreeSpaceEx Lib "kernel32.dll" Alias "GetDiskFreeSpaceExA" (ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailableToCaller As ULong, ByRef lpTotalNumberOfBytes As ULong, ByRef lpTotalNumberOfFreeBytes As ULong) As Integer
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    ''' <summary>
    ''' By Win32 convention a return value above 32 means the launch succeeded.
    ''' </summary>
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Public Declare Function Unlha Lib "unlha32" (ByVal hWnd As Integer, ByVal szCmdLine As String, ByVal szOutput As String, ByVal wSize As Integer) As Integer 'VB6.0

    Public strKub As String = ""
    Public strDat As String = ""
    Public strKey As String = ""

    ''' <summary>
    ''' Module fields have a single copy shared by all code in the program and start at 0 until
    ''' assigned.
    ''' </summary>
    Public ProCode As Integer = 0
    Public ProMode As Integer = 0
    Public ProcessDivision As Integer = 0
    Public ProSeki As Integer = 0
    Public ProcessReading As Integer = 0
    Public ProUnit As Integer = 0
    Public ProSekou As Integer = 0
    Public ProcessCo2 As Integer = 0
    Public ProWebK As Integer = 0
    Public ProSyobun As Integer = 0
    Public ProInnsatu As Integer = 0
    Public ProKiniri As Integer = 0
    Public ProKihon As Integer = 0
    '###C_001
    Public ProAllSet As Integer = 0
    '###C_004
    Public ProKiniriHaccyuuEtsuran As Integer = 0
    Public ProJidoSekisan As Integer = 0
    Public ProcessComparison As Integer = 0

    ''' <summary>
    ''' These arrays start as Nothing, so they must be assigned before indexing.
    ''' </summary>
    Public BukaNen As String() = Nothing
    Public BukaKou As String() = Nothing
    Public KisoTan As String() = Nothing

    Public GroupIndex As Integer = 0

    Public PassKe0 As String = ""
    Public PassKe1 As String = ""
    Public PassKe2 As String = ""

    Public YuzProd As Integer = 0
    Public YuzPass As Integer = 0
    Public YuzCode As Integer = 0
    Public YuzName As String = ""
    Public ProTest As Integer = 0

    '要素試算時のデータファイル
    Public Fname As String = ""
    Public intUserVerUp As Integer = 0

    ''' <summary>
    ''' Declared with Dim inside a module, so it is private to ModuB.
    ''' </summary>
    Dim ProtectionState As ProtectionRecord

    ''' <summary>
    ''' File.Delete does nothing for a missing file, and any exception is caught, so callers never
    ''' see a failure.
    ''' </summary>
    Friend Sub DeleteFile(ByVal lpFileName As String)
        Try

            Call System.IO.File.Delete(lpFileName)

        Catch ex As System.Exception
            Call Program_Check(ex.Message)

        End Try
    End Sub


End Module
