' Lists the running processes that hold any of the given files, using the Windows Restart Manager
' API. The iterator opens a session under a fresh random key, registers the file paths, then calls
' RmGetList, growing the buffer when told more data exists. It maps each reported process ID to a
' Process object and ends the session in Finally. Because it is an iterator, none of this runs
' until enumeration starts, and the session closes when enumeration ends or the enumerator is
' disposed.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Friend Module RestartManager


    Private Const ERROR_SUCCESS As UInteger = &H0
    Private Const ERROR_MORE_DATA As UInteger = &HEA

    <StructLayoutAttribute(LayoutKind.Sequential)>
    Private Structure RM_UNIQUE_PROCESS

        Public dwProcessId As UInteger
        Public ProcessStartTime As System.Runtime.InteropServices.ComTypes.FILETIME

    End Structure

    Private Enum RM_APP_TYPE
        RmUnknownApp = 0
        RmMainWindow = 1
        RmOtherWindow = 2
        RmService = 3
        RmExplorer = 4
        RmConsole = 5
        RmCritical = 1000
    End Enum

    ''' <summary>
    ''' The fixed ByValTStr sizes and the sequential Unicode layout must match the native record
    ''' exactly, or each array element after the first is read at the wrong offset.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure RM_PROCESS_INFO

        Public Process As RM_UNIQUE_PROCESS

        <MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst:=256)>
        Public strAppName As String

        <MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public strServiceShortName As String

        Public ApplicationType As RM_APP_TYPE

        Public AppStatus As UInteger

        Public TSSessionId As UInteger

        ''' <summary>
        ''' Marshalled as a 4-byte Win32 BOOL rather than a 1-byte value, keeping the struct size
        ''' aligned with the native definition.
        ''' </summary>
        <MarshalAsAttribute(UnmanagedType.Bool)>
        Public bRestartable As Boolean

    End Structure

    <DllImportAttribute("Rstrtmgr.dll", CharSet:=CharSet.Unicode)>
    Private Function RmStartSession(ByRef pSessionHandle As UInteger, ByVal dwSessionFlags As UInteger, ByVal strSessionKey As String) As UInteger
    End Function

    <DllImportAttribute("Rstrtmgr.dll")>
    Private Function RmEndSession(ByVal dwSessionHandle As UInteger) As UInteger
    End Function

    <DllImportAttribute("Rstrtmgr.dll", CharSet:=CharSet.Unicode)>
    Private Function RmRegisterResources(ByVal dwSessionHandle As UInteger, ByVal nFiles As UInteger, ByVal rgsFilenames() As String, ByVal nApplications As UInteger, ByVal rgApplications() As RM_UNIQUE_PROCESS, ByVal nServices As UInteger, ByVal rgsServiceNames() As String) As UInteger
    End Function

    ''' <summary>
    ''' The array is marked In and Out so the entries filled by the native call are copied back into
    ''' the managed array.
    ''' </summary>
    <DllImportAttribute("Rstrtmgr.dll")>
    Private Function RmGetList(ByVal dwSessionHandle As UInteger, ByRef pnProcInfoNeeded As UInteger, ByRef pnProcInfo As UInteger, <InAttribute(), OutAttribute()> ByVal rgAffectedApps() As RM_PROCESS_INFO, ByRef lpdwRebootReasons As UInteger) As UInteger
    End Function

    Public Iterator Function EnumerateProcessesUsingFiles(filePaths As String()) As IEnumerable(Of Process)
        ' Null or empty input yields an empty sequence without opening a session.
        If filePaths Is Nothing OrElse filePaths.Length = 0 Then
            Exit Function
        End If

        Dim handle As UInteger

        Try

            ' The "N" format gives a 32-digit GUID with no hyphens, so each call gets its own
            ' session key.
            Dim retValue = RmStartSession(handle, 0, Guid.NewGuid().ToString("N"))
            If retValue <> ERROR_SUCCESS Then
                Throw New Win32Exception("Failed to start a Restart Manager session.")
            End If

            Dim resultFromRegisterResources As UInteger
            ' Only file paths are registered; the process and service lists are passed as empty.
            resultFromRegisterResources = RmRegisterResources(handle, CType(filePaths.Length, UInteger), filePaths, 0, Nothing, 0, Nothing)

            If resultFromRegisterResources <> ERROR_SUCCESS Then
                Throw New Win32Exception("Failed to register target files to a Restart Manager session.")
            End If

            Dim pnProcInfoNeeded As UInteger = 0UI
            Dim pnProcInfo As UInteger = 0UI
            Dim rgAffectedApps() As RM_PROCESS_INFO = Nothing
            Dim resultGetList As UInteger = 0UI
            Dim lpdwRebootReasons As UInteger = 0UI

            ' With a count of 0 and no buffer, the first call only reports the size needed. For
            ' example, three holders give ERROR_MORE_DATA with pnProcInfoNeeded = 3. The array is
            ' then sized to 3 and the call is retried.
            Do
                resultGetList = RmGetList(handle, pnProcInfoNeeded, pnProcInfo, rgAffectedApps, lpdwRebootReasons)

                Select Case resultGetList
                    Case ERROR_SUCCESS
                        ' Just continue. This is the normal path.
                        Exit Select
                    Case ERROR_MORE_DATA
                        ' The result code will be handled by the loop condition.
                        ReDim rgAffectedApps(CType(pnProcInfoNeeded, Integer) - 1)
                        pnProcInfo = CType(rgAffectedApps.Length, UInteger)
                        Continue Do
                    Case Else
                        Throw New Win32Exception("Failed to get processes using target files with a Restart Manager session.")
                End Select

                ' On success pnProcInfo holds the number of entries filled, so 0 means no process
                ' uses the files.
                If pnProcInfo = 0UI Then
                    Exit Do
                End If

                ' Only the filled entries are read, since the buffer may be larger than the
                ' returned count.
                For Each processInfo In Linq.Enumerable.Take(rgAffectedApps, CInt(pnProcInfo))

                    Dim process As Process = Nothing
                    ' GetProcessById throws ArgumentException when the process has already exited,
                    ' so such entries are skipped.
                    Try
                        process = Process.GetProcessById(CType(processInfo.Process.dwProcessId, Integer))
                    Catch ex As ArgumentException
                    End Try

                    If process IsNot Nothing Then
                        Yield process
                    End If
                Next

            Loop While resultGetList <> ERROR_SUCCESS
        Finally
            ' Runs on normal completion, on exceptions, and on early disposal of the enumerator.
            RmEndSession(handle)
        End Try

    End Function

End Module
