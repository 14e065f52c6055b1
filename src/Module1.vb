' Declares bindings into LTPKAPI.DLL for a hardware key device, plus three demo routines that
' drive it. Each routine calls SKAPIInitialize first and SKAPIClose after its device calls, then
' reports the result in a message box. Every check treats a nonzero Short return as success. The
' module-level pcd holds the control block that SKControlReadWrite sends, so it must be filled and
' have its key array sized before that routine runs.
Imports System.Runtime.InteropServices
Module Module1

    ''' <summary>
    ''' Shared control block passed by reference to SKAPISetControlData; its byEncryptKey array
    ''' stays Nothing until Initialize is called on it.
    ''' </summary>
    Public pcd As SKCTRLDAT

    Public Declare Function SKAPIInitialize Lib "LTPKAPI.DLL" () As Short
    Public Declare Sub SKAPIClose Lib "LTPKAPI.DLL" ()
    ''' <summary>
    ''' buffer is declared ByRef As Byte, so callers pass the first element of an array and the
    ''' native side receives the address of the array's data.
    ''' </summary>
    Public Declare Function SKAPIGetUserData Lib "LTPKAPI.DLL" (ByRef DevelopID As Guid, ByVal readPwd As Integer, ByRef buffer As Byte) As Short
    Public Declare Function SKAPISetUserData Lib "LTPKAPI.DLL" (ByRef DevelopID As Guid, ByVal writePwd As Integer, ByRef buffer As Byte) As Short
    ''' <summary>
    ''' VBByRefStr marshals key as a string buffer that the native code is allowed to modify.
    ''' </summary>
    Public Declare Function SKAPIInitEncryptKey Lib "LTPKAPI.DLL" (ByVal nAlgorithm As Integer, ByRef DevelopID As Guid, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key As String) As Short
    Public Declare Function SKAPIEncrypt Lib "LTPKAPI.DLL" (ByRef buffer As Byte) As Short
    Public Declare Function SKAPIDecrypt Lib "LTPKAPI.DLL" (ByRef buffer As Byte) As Short
    Public Declare Function SKAPIEnumDevices Lib "LTPKAPI.DLL" (ByVal lpEnumDeviceProc As EnumDeviceProc, ByVal lParam As Integer) As Integer
    Public Declare Function SKAPIChangeAdminPassword Lib "LTPKAPI.DLL" (ByRef pidDevice As Guid, ByVal pbyOld As String, ByVal pbyNew As String) As Short
    Public Declare Function SKAPIGetControlData Lib "LTPKAPI.DLL" (ByRef pidDevice As Guid, ByVal pbyPasswd As String, ByRef pcd As SKCTRLDAT) As Short
    Public Declare Function SKAPISetControlData Lib "LTPKAPI.DLL" (ByRef pidDevice As Guid, ByVal pbyPasswd As String, ByRef pcd As SKCTRLDAT) As Short

    Public Declare Function PKAPISHA1HashbyHard Lib "LTPKAPI.DLL" (ByRef pidDevice As Guid, ByVal readPwd As Int32, ByRef PlainText As Byte, ByVal ulLength As Int32, ByRef pudDigest As Byte) As Int32
    Public Declare Function PKAPISHA1HashbySoft Lib "LTPKAPI.DLL" (ByRef pidDevice As Guid, ByVal readPwd As Int32, ByRef PlainText As Byte, ByVal ulLength As Int32, ByRef pucKey As Byte, ByVal ulKeyLength As Int32, ByRef pudDigest As Byte) As Int32

    ''' <summary>
    ''' Field order gives the native layout: developer GUID, read password, write password, then 16
    ''' key bytes stored inline.
    ''' </summary>
    Structure SKCTRLDAT
        Dim guidDevelop As Guid
        Dim dwRdPasswd As Integer
        Dim dwWrPasswd As Integer
        ''' <summary>
        ''' SizeConst 16 marshals exactly 16 bytes inline, and marshaling fails if the array length
        ''' differs from that size.
        ''' </summary>
        <VBFixedArray(15), MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Dim byEncryptKey() As Byte
        ''' <summary>
        ''' A structure cannot size its arrays automatically, so this must run before pcd is
        ''' marshaled; the upper bound 15 gives 16 elements.
        ''' </summary>
        Public Sub Initialize()
            ReDim byEncryptKey(15)
        End Sub
    End Structure

    Public Delegate Function EnumDeviceProc(ByRef DevelopID As Guid, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' The upper bound 16 gives 17 elements, indexed 0 to 16.
    ''' </summary>
    Public PKGuid(16) As Guid
    Sub SKReadWrite(ByRef DevelopID As Guid, ByRef readPwd As Int32, ByRef writePwd As Int32)
        ' buf(64) holds 65 bytes, and buf(0) gives the native calls the start of the array.
        Dim buf(64) As Byte
        Dim err As Short
        err = SKAPIInitialize()
        If (err <> 0) Then
            err = SKAPIGetUserData(DevelopID, readPwd, buf(0))
            If (err <> 0) Then
                ' The bytes just read into buf are written back with the write password, so a full
                ' success leaves the stored user data as it was.
                err = SKAPISetUserData(DevelopID, writePwd, buf(0))
                If (err <> 0) Then
                    MsgBox("success", 0, "VB Demo")
                Else
                    MsgBox("SKAPISetUserData error", 0, "VB Demo")
                End If
            Else
                MsgBox("SKAPIGetUserData error", 0, "VB Demo")
            End If
            ' Close runs only when initialization succeeded, and it runs whichever way the data
            ' calls turned out.
            SKAPIClose()
        Else
            MsgBox("SKAPIInitialize error", 0, "VB Demo")
        End If
    End Sub

    Sub SKControlReadWrite(ByRef pidDevice As Guid)
        Dim err As Short
        Dim pbyPasswd As String
        pbyPasswd = "00000000"
        err = SKAPIInitialize()
        ' pcd goes out exactly as it stands in the module field at the time of this call.
        err = SKAPISetControlData(pidDevice, pbyPasswd, pcd)
        If (err <> 0) Then
            MsgBox("write ok", 0, "VB Demo")
        Else
            MsgBox("write error", 0, "VB Demo")
        End If
        SKAPIClose()
    End Sub

    Sub SKChangeAdminPassword(ByRef pidDevice As Guid)
        Dim err As Short
        Dim pbyOld As String
        Dim pbyNew As String
        pbyOld = "12345678"
        pbyNew = "12345678"
        err = SKAPIInitialize()
        If (err <> 0) Then
            ' The old and new strings are the same, so a successful call leaves the admin password
            ' unchanged.
            err = SKAPIChangeAdminPassword(pidDevice, pbyOld, pbyNew)
            If (err <> 0) Then
                MsgBox("Change Password ok", 0, "VB Demo")
            Else
                MsgBox("Change Password Error", 0, "VB Demo")
            End If
            SKAPIClose()
        Else
            MsgBox("read/write error", 0, "VB Demo")
        End If
    End Sub

End Module
