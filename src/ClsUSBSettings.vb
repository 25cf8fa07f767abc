Option Explicit On
Imports Microsoft.Win32
Imports System.Security.Principal

''' <summary>
''' Turns USB and DVD storage blocking on or off by copying one of four prepared policy files over
''' the machine Registry.pol and running gpupdate /force. The constructor builds the four source
''' paths from the application folder and then reads the current state into USB_BLOCKED_STATUS and
''' DVD_BLOCKED_STATUS from two registry keys. The block and unblock functions use those flags to
''' pick a file that keeps the other device's current state. They do not update the flags, so
''' GetCurrentDeviceStatus must run again after a change. Separate helpers open a monthly log, check
''' for a running process, check for administrator rights and compare a month-based access code.
''' </summary>
Friend Class ClsUSBSettings : Implements System.IDisposable

    ''' <summary>
    ''' Only whether this key exists under HKLM is used, as the sign that USB storage is blocked;
    ''' none of its values are read.
    ''' </summary>
    Private Const USBRegpath As String = "Software\Policies\Microsoft\Windows\RemovableStorageDevices\{53f5630d-b6bf-11d0-94f2-00a0c91efb8b}"
    Private Const DVDRegpath As String = "Software\Policies\Microsoft\Windows\RemovableStorageDevices\{53f56308-b6bf-11d0-94f2-00a0c91efb8b}"
    Public StrPubVersionNumber As String = "v1.0C"
    Public StrMultiXLProcessName As String = "MultiXL"
    Public USB_BLOCKED_STATUS As Boolean = False
    Public DVD_BLOCKED_STATUS As Boolean = False

    'Close, Dispose and other communication related variables.
    Private ObjTextWriterComLog As System.IO.StreamWriter
    ''' <summary>
    ''' Every apply overwrites this file in place, so writing it needs rights to the Windows folder.
    ''' </summary>
    Private Const StrDestinationGPMachinePath As String = "C:\Windows\System32\GroupPolicy\Machine\Registry.pol"
    Private StrBlockUSBPath As String = ""
    Private StrBlockDVDPath As String = ""
    Private StrBlockUSBandDVD As String = ""
    Private StrUnblockUSBandDVD As String = ""

    Public Sub New(ByVal pstrApplicationPath As String)
        ' No check that these files exist is made here; a missing one shows up later as a failed
        ' copy and a False result.
        StrBlockUSBPath = pstrApplicationPath & "\SupportFiles\01.pol"
        StrBlockDVDPath = pstrApplicationPath & "\SupportFiles\10.pol"
        StrBlockUSBandDVD = pstrApplicationPath & "\SupportFiles\11.pol"
        StrUnblockUSBandDVD = pstrApplicationPath & "\SupportFiles\00.pol"
        ' Reading the state here means the flags are valid before any block or unblock call.
        GetCurrentDeviceStatus()
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        If ObjTextWriterComLog IsNot Nothing Then ObjTextWriterComLog.Dispose()
        System.GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Returns the result of the first case that matches. For example, blocking USB alone while
    ''' DVD_BLOCKED_STATUS is True applies the both-devices file, so DVD stays blocked. With both
    ''' arguments False nothing is written and True is returned.
    ''' </summary>
    Public Function FunblockDevice(ByVal PblnBlockDVD As Boolean, ByVal PblnBlockUSB As Boolean) As Boolean
        Try
            'Blocking DVD & USB
            If PblnBlockDVD = True Then
                ' Testing for both devices first keeps the DVD-only branch below from picking the
                ' single-device file.
                If PblnBlockUSB = True Then
                    Return FunApplyGroupPolicy(StrBlockUSBandDVD, StrDestinationGPMachinePath)
                End If
            End If

            'Blocking DVD only
            If PblnBlockDVD = True Then
                If USB_BLOCKED_STATUS = True Then
                    Return FunApplyGroupPolicy(StrBlockUSBandDVD, StrDestinationGPMachinePath)
                Else
                    Return FunApplyGroupPolicy(StrBlockDVDPath, StrDestinationGPMachinePath)
                End If
            End If

            'Blocking USB Only
            If PblnBlockUSB = True Then
                If DVD_BLOCKED_STATUS = True Then
                    Return FunApplyGroupPolicy(StrBlockUSBandDVD, StrDestinationGPMachinePath)
                Else
                    Return FunApplyGroupPolicy(StrBlockUSBPath, StrDestinationGPMachinePath)
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Where two policies are applied in turn, the first result is discarded and only the second
    ''' one is returned. With both arguments False nothing is written and False is returned.
    ''' </summary>
    Public Function FunUnblockDevice(ByVal PblnUnBlockDVD As Boolean, ByVal PblnUnBlockUSB As Boolean) As Boolean
        'Unlocking DVD & USB
        If PblnUnBlockDVD = True Then
            If PblnUnBlockUSB = True Then
                FunApplyGroupPolicy(StrBlockDVDPath, StrDestinationGPMachinePath)
                Return FunApplyGroupPolicy(StrUnblockUSBandDVD, StrDestinationGPMachinePath)
            End If
        End If

        'Unblocking DVD only
        If PblnUnBlockDVD = True Then
            ' If USB stays blocked, the last file applied is the USB-only one, so only the DVD
            ' block is lifted.
            If USB_BLOCKED_STATUS = True Then
                FunApplyGroupPolicy(StrBlockUSBandDVD, StrDestinationGPMachinePath)
                Return FunApplyGroupPolicy(StrBlockUSBPath, StrDestinationGPMachinePath)
            Else
                FunApplyGroupPolicy(StrBlockDVDPath, StrDestinationGPMachinePath)
                Return FunApplyGroupPolicy(StrUnblockUSBandDVD, StrDestinationGPMachinePath)
            End If
        End If

        'Unblocking USB Only
        If PblnUnBlockUSB = True Then
            ' A DVD block that is already in place is kept by applying the DVD-only file.
            If DVD_BLOCKED_STATUS = True Then
                Return FunApplyGroupPolicy(StrBlockDVDPath, StrDestinationGPMachinePath)
            Else
                Return FunApplyGroupPolicy(StrUnblockUSBandDVD, StrDestinationGPMachinePath)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns True once gpupdate has exited, without checking its exit code; any exception from
    ''' the copy or the process start gives False.
    ''' </summary>
    Public Function FunApplyGroupPolicy(ByVal PstrSourcefile As String, ByVal PstrDestinationFile As String) As Boolean
        Dim psi As New ProcessStartInfo

        Try
            ' The wait cursor is not reset in this function.
            Cursor.Current = Cursors.WaitCursor

            System.IO.File.Copy(PstrSourcefile, PstrDestinationFile, True)
            psi.FileName = "c:\windows\system32\GpUpdate"
            psi.Arguments = "/force"
            psi.CreateNoWindow = True
            psi.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden

            ' WaitForExit blocks the calling thread until the policy refresh ends.
            Using p As Process = Process.Start(psi)
                p.WaitForExit()
            End Using

            Return True
        Catch
            Return False
        Finally
            psi = Nothing
        End Try

    End Function

    ''' <summary>
    ''' The month and year in the file name start a new log file each month, and append mode keeps
    ''' earlier lines from the same month. AutoFlush makes each line reach disk as soon as it is
    ''' written.
    ''' </summary>
    Public Function SubCreateLogDirectory() As Boolean
        Dim blnResult As Boolean = False
        Try
            If Not System.IO.Directory.Exists(strLogDirectory) Then
                System.IO.Directory.CreateDirectory(strLogDirectory)
            End If
            ObjTextWriterComLog = New System.IO.StreamWriter(strLogDirectory & "\" & "ConsumableManagementBlockDVD_USB_Log_" & String.Format("{0:MMyyyy}", System.DateTime.Now) & ".TXT", True)
            If ObjTextWriterComLog IsNot Nothing Then ObjTextWriterComLog.AutoFlush = True
            blnResult = True
        Catch ex As Exception
            blnResult = False
        End Try
        Return blnResult
    End Function


    ''' <summary>
    ''' Writes nothing until SubCreateLogDirectory has succeeded, and write errors are ignored.
    ''' </summary>
    Public Sub FunPubWriteToComLogFile(ByVal StrMsg As String)
        Try
            If ObjTextWriterComLog IsNot Nothing Then ObjTextWriterComLog.WriteLine(">" & StrMsg)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' If opening a key throws, that device's flag keeps its previous value.
    ''' </summary>
    Public Sub GetCurrentDeviceStatus()
        Try
            Dim objRegkey As RegistryKey
            objRegkey = Registry.LocalMachine.OpenSubKey(USBRegpath)
            If objRegkey IsNot Nothing Then
                objRegkey.Close()
                USB_BLOCKED_STATUS = True
            Else
                USB_BLOCKED_STATUS = False
            End If
        Catch
        End Try

        Try
            Dim objRDVDkey As RegistryKey
            objRDVDkey = Registry.LocalMachine.OpenSubKey(DVDRegpath)
            If objRDVDkey IsNot Nothing Then
                objRDVDkey.Close()
                DVD_BLOCKED_STATUS = True
            Else
                DVD_BLOCKED_STATUS = False

            End If
        Catch
        End Try
    End Sub

    Public Function FunCheckMultiXLprocessRunning() As Boolean
        Try
            ' The name is matched without the .exe extension; any exception is treated as the
            ' process not running.
            If System.Diagnostics.Process.GetProcessesByName(StrMultiXLProcessName).Length > 0 Then
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function


    Public Function isAdministrator() As Boolean
        'This function checks whether the current user is a Administrator
        Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim principal As WindowsPrincipal = New WindowsPrincipal(identity)
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function


    ''' <summary>
    ''' The expected code depends only on the current month, so it is the same for the whole month
    ''' and changes when the month changes. The match is an exact string comparison, and any
    ''' conversion error gives False.
    ''' </summary>
    Public Function FunCheckAccessCode(ByVal PstrAccessCode As String) As Boolean
        Dim bytCurrentMonth As Byte
        Try
            bytCurrentMonth = Convert.ToByte(DateTime.Now.Month())
            ' Only the first three digits of this value are used below; a value with fewer than
            ' three digits is padded on the left with zeros.
            Dim decX As Decimal = System.Convert.ToDecimal(Math.Pow(12, bytCurrentMonth) + (12 - bytCurrentMonth))
            Dim strOddInt, strBaseXInt, strOutput As String
            strBaseXInt = System.Convert.ToString(decX)
            If strBaseXInt.Length > 3 Then
                strBaseXInt = strBaseXInt.Substring(0, 3)
            ElseIf strBaseXInt.Length < 3 Then
                strBaseXInt = strBaseXInt.PadLeft(3, System.Convert.ToChar("0"))
            End If
            Dim charArrayofBaseXInt() As Char = strBaseXInt.ToCharArray()
            ' The first pair is (12 − month) plus the product of the first two digits. Since a
            ' digit product is at most 81, this pair always has two digits.
            strOddInt = System.Convert.ToString(12 - bytCurrentMonth + (System.Convert.ToByte(System.Convert.ToString(charArrayofBaseXInt(0))) * System.Convert.ToByte(System.Convert.ToString(charArrayofBaseXInt(1))))).PadLeft(2, System.Convert.ToChar("0"))

            ' The last pair is the month plus the product of the second and third digits. Its
            ' maximum is 12 + 81 = 93, so it also always has two digits.
            strOutput = System.Convert.ToString(bytCurrentMonth + (System.Convert.ToByte(System.Convert.ToString(charArrayofBaseXInt(1))) * System.Convert.ToByte(System.Convert.ToString(charArrayofBaseXInt(2))))).PadLeft(2, System.Convert.ToChar("0"))

            Dim strValue As String = strOddInt & strBaseXInt & strOutput
            ' The joined string is always 2 + 3 + 2 = 7 characters, so keeping six drops the last
            ' digit of the final pair.
            strValue = strValue.Substring(0, 6)
            If strValue = PstrAccessCode Then
                Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

End Class
