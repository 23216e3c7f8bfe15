' Declares the native entry points of LTPKAPI.DLL for a LockStar PK device, plus a result enum for
' code that wraps them. Each call returns a Short status, and device calls take the device's Guid
' by reference.
Imports System.Runtime.InteropServices

''' <summary>
''' Members after Success take the next values implicitly: InitializeFailed is 1, Failed 2,
''' InvalidArgument 3.
''' </summary>
Public Enum LockStarPkIfResult
    Success = 0
    InitializeFailed
    Failed
    InvalidArgument
End Enum

Module LockStarApi
    Public Declare Function SKAPIInitialize Lib "LTPKAPI.DLL" () As Short
    Public Declare Sub SKAPIClose Lib "LTPKAPI.DLL" ()


    ''' <summary>
    ''' A ByRef Byte passes the address of one Byte, so callers hand in an array's first element and
    ''' the library reads or fills the bytes after it.
    ''' </summary>
    Public Declare Function SKAPIGetUserData Lib "LTPKAPI.DLL" (ByRef DevelopID As Guid, readPwd As Integer, ByRef buffer As Byte) As Short
    Public Declare Function SKAPISetUserData Lib "LTPKAPI.DLL" (ByRef DevelopID As Guid, writePwd As Integer, ByRef buffer As Byte) As Short

    ''' <summary>
    ''' VBByRefStr lets the library write into the string buffer and copies the changes back to the
    ''' caller's String.
    ''' </summary>
    Public Declare Function SKAPIInitEncryptKey Lib "LTPKAPI.DLL" (nAlgorithm As Integer, ByRef DevelopID As Guid, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key As String) As Short
    Public Declare Function SKAPIEncrypt Lib "LTPKAPI.DLL" (ByRef buffer As Byte) As Short
    Public Declare Function SKAPIDecrypt Lib "LTPKAPI.DLL" (ByRef buffer As Byte) As Short


    ''' <summary>
    ''' SKAPIEnumDevices calls this for each device, passing its Guid and the lParam given to that
    ''' call.
    ''' </summary>
    Public Delegate Function EnumDeviceProc(ByRef DevelopID As Guid, lParam As Integer) As Short
    Public Declare Function SKAPIEnumDevices Lib "LTPKAPI.DLL" (lpEnumDeviceProc As EnumDeviceProc, lParam As Integer) As Short

    Public Declare Function SKAPIChangeAdminPassword Lib "LTPKAPI.DLL" (ByRef pidDevice As Guid, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pbyOld As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pbyNew As String) As Short
    Public Declare Function SKAPIGetControlData Lib "LTPKAPI.DLL" (ByRef pidDevice As Guid, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pbyPasswd As String, ByRef pcd As SKCONTROLDATA) As Short
    Public Declare Function SKAPISetControlData Lib "LTPKAPI.DLL" (ByRef pidDevice As Guid, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pbyPasswd As String, ByRef pcd As SKCONTROLDATA) As Short


    Public Declare Function PKAPISHA1HashbyHard Lib "LTPKAPI.DLL" (ByRef pidDevice As Guid, readPwd As Integer, ByRef PlainText As Byte, ulLength As Integer, ByRef pudDigest As Byte) As Short
    Public Declare Function PKAPISHA1HashbySoft Lib "LTPKAPI.DLL" (ByRef pidDevice As Guid, readPwd As Integer, ByRef PlainText As Byte, ulLength As Integer, ByRef pucKey As Byte, ulKeyLength As Integer, ByRef pudDigest As Byte) As Short
End Module
