' Turns millimetre vector paths into an HP-GL byte stream and writes it straight to a Graphtec
' cutter's USB printer interface through Win32, with no print spooler or driver involved.
' SendCutJob is the entry point. It cleans the paths, refuses to run while a SignCut process is
' present, builds the payload, finds the device path through SetupAPI, opens it with CreateFile,
' and streams the bytes in 512-byte writes. Expected problems come back as a SendResult with
' Success left False. Win32 failures are raised as IOException through NewWin32Exception. CutHpgl
' wraps SendCutJob and turns an unsuccessful result into an exception.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows

Friend NotInheritable Class GraphtecUsbDirect

    Private Const GraphtecVid As String = "0B4D"
    Private Const GraphtecPid As String = "1122"
    ''' <summary>
    ''' HP-GL plotter units per millimetre, so one unit is 0.025 mm; MmToUnits multiplies by this
    ''' before rounding.
    ''' </summary>
    Private Const UnitsPerMm As Integer = 40

    Private Const DigcfPresent As UInteger = &H2UI
    Private Const DigcfDeviceInterface As UInteger = &H10UI
    Private Const GenericRead As UInteger = &H80000000UI
    Private Const GenericWrite As UInteger = &H40000000UI
    Private Const FileShareRead As UInteger = &H1UI
    Private Const FileShareWrite As UInteger = &H2UI
    Private Const OpenExisting As UInteger = 3UI
    Private Const FileAttributeNormal As UInteger = &H80UI
    Private Const ErrorNoMoreItems As Integer = 259

    ''' <summary>
    ''' Device interface class passed to SetupDiGetClassDevs and SetupDiEnumDeviceInterfaces; only
    ''' interfaces of this class are searched for the Graphtec vid/pid.
    ''' </summary>
    Private ReadOnly Shared UsbPrintInterfaceGuid As New Guid("28D78FAD-5A12-11D1-AE5B-0000F803A8C2")
    Private ReadOnly Shared InvalidHandleValue As IntPtr = New IntPtr(-1)

    ''' <summary>
    ''' Managed mirror of SP_DEVICE_INTERFACE_DATA. The Reserved field is pointer-sized, so
    ''' Marshal.SizeOf gives different sizes on x86 and x64, and CbSize must be set from it before
    ''' each enumeration call.
    ''' </summary>
    Private Structure SpDeviceInterfaceData
        Public CbSize As Integer
        Public InterfaceClassGuid As Guid
        Public Flags As Integer
        Public Reserved As UIntPtr
    End Structure

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Rejects points with a NaN or infinite coordinate, which would otherwise reach CInt in
    ''' MmToUnits as invalid values.
    ''' </summary>
    Private Shared Function IsFinite(point As Point) As Boolean
        Return Not Double.IsNaN(point.X) AndAlso Not Double.IsInfinity(point.X) AndAlso
               Not Double.IsNaN(point.Y) AndAlso Not Double.IsInfinity(point.Y)
    End Function

    ''' <summary>
    ''' Matches any process whose name contains "signcut" in any case. A process whose name cannot
    ''' be read counts as no match, and a failure listing processes returns False, so this check
    ''' never blocks a send on its own errors.
    ''' </summary>
    Private Shared Function IsSignCutRunning() As Boolean
        Try
            Return Process.GetProcesses().Any(Function(p)
                                                  Try
                                                      Return p.ProcessName.IndexOf("signcut", StringComparison.OrdinalIgnoreCase) >= 0
                                                  Catch
                                                      Return False
                                                  End Try
                                              End Function)
        Catch
            Return False
        End Try
    End Function

    Public Shared Function SendCutJob(pathsMm As IReadOnlyList(Of List(Of Point))) As SendResult
        Dim result As New SendResult()

        ' Non-finite points are dropped from inside a path, so the points on either side become
        ' consecutive. Any path left with fewer than two points is discarded, and PathCount
        ' reflects only the surviving paths.
        Dim paths = pathsMm.
            Select(Function(path) path.Where(AddressOf IsFinite).Select(Function(p) New Point(p.X, p.Y)).ToList()).
            Where(Function(path) path.Count >= 2).
            ToList()

        result.PathCount = paths.Count

        If paths.Count = 0 Then
            result.Message = "No vector paths were available to send directly to the Graphtec."
            Return result
        End If

        ' Checked before the device is searched or opened, so nothing is written while the other
        ' application may hold the cutter.
        If IsSignCutRunning() Then
            result.Message = "SignCut appears to be running. Close SignCut or use whichever app currently owns the Graphtec, then try again."
            Return result
        End If

        ' The payload is built before the device lookup, so a missing cutter still costs the full
        ' encoding work.
        Dim payload As Byte() = BuildPayload(paths)
        Dim devicePath As String = FindGraphtecUsbPrintDevicePath()
        If String.IsNullOrWhiteSpace(devicePath) Then
            result.Message = $"Could not find a USB printer/plotter interface for Graphtec VID {GraphtecVid}, PID {GraphtecPid}."
            Return result
        End If

        result.DevicePath = devicePath

        ' Opened for write only, with shared read/write, so another open handle on the interface
        ' does not make this call fail.
        Dim handle As IntPtr = CreateFile(
            devicePath,
            GenericWrite,
            FileShareRead Or FileShareWrite,
            IntPtr.Zero,
            OpenExisting,
            FileAttributeNormal,
            IntPtr.Zero)

        ' NewWin32Exception must be called right after the failed CreateFile so that
        ' GetLastWin32Error still holds its code.
        If handle = InvalidHandleValue Then
            Throw NewWin32Exception($"Could not open the Graphtec USB printer interface for direct write: {devicePath}")
        End If

        Try
            WriteAll(handle, payload)
            result.BytesSent = payload.Length
            result.Success = True
            result.Message = $"Sent {paths.Count} vector path(s), {payload.Length:N0} bytes, directly to the Graphtec USB printer interface."
            Return result
        Finally
            ' Runs whether WriteAll returns or throws, so the device handle is released on every
            ' path after a successful open.
            CloseHandle(handle)
        End Try
    End Function

    ''' <summary>
    ''' Sends through SendCutJob and throws with its Message when the send did not succeed. Force
    ''' and speed of 0 leave the cutter's panel settings in charge; BuildPayload sends neither.
    ''' </summary>
    Public Shared Function CutHpgl(pathsMm As IReadOnlyList(Of List(Of Point)), force As Integer, speed As Integer) As SendResult
        Dim result = SendCutJob(pathsMm)
        If Not result.Success Then Throw New InvalidOperationException(result.Message)
        Return result
    End Function

    ''' <summary>
    ''' Emits IN; SP1; PA0,0; then, for each path, a pen-up move to its first point, pen-down runs
    ''' through the rest, and a final pen-up at its last point, ending with SP0;.
    ''' </summary>
    Private Shared Function BuildPayload(pathsMm As IReadOnlyList(Of List(Of Point))) As Byte()
        ' Initial capacity estimates 18 bytes per point with a 4096-byte floor; for example, 1000
        ' points reserve 18000 bytes. The stream still grows if the estimate is short.
        Using ms As New MemoryStream(Math.Max(4096, pathsMm.Sum(Function(p) p.Count) * 18))
            WriteAscii(ms, "IN;")
            WriteAscii(ms, "SP1;")
            WriteAscii(ms, "PA0,0;")

            For Each path In pathsMm
                ' Paths shorter than two points would produce a pen-up with no cut, so they emit
                ' nothing.
                If path.Count < 2 Then Continue For
                Dim first = ToUnits(path(0))
                WriteAscii(ms, $"PU{first.Item1},{first.Item2};")

                Dim index = 1
                While index < path.Count
                    ' Splits long runs into PD commands of at most 80 coordinate pairs. For a
                    ' 200-point path, PD covers indices 1–80, 81–160 and 161–199.
                    Dim chunkCount = Math.Min(80, path.Count - index)
                    Dim sb As New StringBuilder("PD")
                    For j = 0 To chunkCount - 1
                        If j > 0 Then sb.Append(",")
                        Dim p = ToUnits(path(index + j))
                        sb.Append(p.Item1).Append(",").Append(p.Item2)
                    Next
                    sb.Append(";")
                    WriteAscii(ms, sb.ToString())
                    ' Index advances by a full 80 even after a shorter final chunk; the loop ends
                    ' because index is then past Count.
                    index += 80
                End While

                ' The pen-up at the path's own end point lifts the blade before the next path's PU
                ' travel move.
                Dim last = ToUnits(path(path.Count - 1))
                WriteAscii(ms, $"PU{last.Item1},{last.Item2};")
            Next

            WriteAscii(ms, "SP0;")
            Return ms.ToArray()
        End Using
    End Function

    Private Shared Function ToUnits(point As Point) As (Integer, Integer)
        Return (MmToUnits(point.X), MmToUnits(point.Y))
    End Function

    Private Shared Function MmToUnits(mm As Double) As Integer
        ' Rounds half away from zero. For example, 12.5 mm gives 500 units, 0.0125 mm gives 0.5
        ' and rounds to 1, and −0.0125 mm rounds to −1.
        Return CInt(Math.Round(mm * UnitsPerMm, MidpointRounding.AwayFromZero))
    End Function

    Private Shared Sub WriteAscii(stream As Stream, command As String)
        Dim data = Encoding.ASCII.GetBytes(command)
        stream.Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' Returns the first present interface whose lower-cased path contains both "vid_" and "pid_"
    ''' with the Graphtec ids, or Nothing when enumeration runs out.
    ''' </summary>
    Private Shared Function FindGraphtecUsbPrintDevicePath() As String
        Dim classGuid = UsbPrintInterfaceGuid
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(classGuid, IntPtr.Zero, IntPtr.Zero, DigcfPresent Or DigcfDeviceInterface)
        If deviceInfoSet = InvalidHandleValue Then
            Throw NewWin32Exception("Could not enumerate USB printer interfaces.")
        End If

        Try
            Dim index As UInteger = 0
            While True
                ' A fresh struct is made for each index so CbSize is set before every
                ' SetupDiEnumDeviceInterfaces call.
                Dim ifData As New SpDeviceInterfaceData()
                ifData.CbSize = Marshal.SizeOf(Of SpDeviceInterfaceData)()

                If Not SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, classGuid, index, ifData) Then
                    Dim err = Marshal.GetLastWin32Error()
                    ' ERROR_NO_MORE_ITEMS is the normal end of enumeration; any other failure code
                    ' is raised with that code passed in explicitly.
                    If err = ErrorNoMoreItems Then Exit While
                    Throw NewWin32Exception("Could not enumerate USB printer interface.", err)
                End If

                Dim requiredSize As Integer
                ' The first detail call passes no buffer only to learn requiredSize, so its False
                ' result is expected and ignored.
                SetupDiGetDeviceInterfaceDetail(deviceInfoSet, ifData, IntPtr.Zero, 0, requiredSize, IntPtr.Zero)

                If requiredSize > 0 Then
                    Dim detailData As IntPtr = Marshal.AllocHGlobal(requiredSize)
                    Try
                        ' SP_DEVICE_INTERFACE_DETAIL_DATA_W.cbSize must be 8 on x64 and 6 on x86.
                        Marshal.WriteInt32(detailData, If(IntPtr.Size = 8, 8, 6))
                        If SetupDiGetDeviceInterfaceDetail(deviceInfoSet, ifData, detailData, requiredSize, requiredSize, IntPtr.Zero) Then
                            ' The device path string starts right after the 4-byte cbSize field of
                            ' the detail structure.
                            Dim devicePath As String = Marshal.PtrToStringUni(IntPtr.Add(detailData, 4))
                            If Not String.IsNullOrWhiteSpace(devicePath) Then
                                Dim normalized = devicePath.ToLowerInvariant()
                                If normalized.Contains($"vid_{GraphtecVid.ToLowerInvariant()}") AndAlso normalized.Contains($"pid_{GraphtecPid.ToLowerInvariant()}") Then
                                    Return devicePath
                                End If
                            End If
                        End If
                    Finally
                        ' Freed in Finally so the buffer is released even when the match returns
                        ' from inside the Try.
                        Marshal.FreeHGlobal(detailData)
                    End Try
                End If

                index += 1UI
            End While
        Finally
            ' Destroys the device info set on every exit, including the early Return of a match
            ' and thrown enumeration errors.
            SetupDiDestroyDeviceInfoList(deviceInfoSet)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Writes at most 512 bytes per WriteFile call and advances by the count actually written, so
    ''' partial writes are retried from the right offset. A 1300-byte payload written in full goes
    ''' as 512, 512 and 276. A zero-byte write throws rather than looping forever.
    ''' </summary>
    Private Shared Sub WriteAll(handle As IntPtr, payload As Byte())
        Dim offset As Integer = 0
        While offset < payload.Length
            Dim chunkLength As Integer = Math.Min(512, payload.Length - offset)
            Dim chunk(chunkLength - 1) As Byte
            Buffer.BlockCopy(payload, offset, chunk, 0, chunkLength)

            Dim written As UInteger
            If Not WriteFile(handle, chunk, CUInt(chunk.Length), written, IntPtr.Zero) Then
                Throw NewWin32Exception("USB WriteFile failed while sending the Graphtec cut job.")
            End If

            If written = 0 Then
                Throw New IOException("USB WriteFile returned 0 bytes while sending the Graphtec cut job.")
            End If

            offset += CInt(written)
        End While

        FlushFileBuffers(handle)
    End Sub

    ''' <summary>
    ''' Reads GetLastWin32Error unless a code is given, so callers must use it before any other
    ''' Win32 call. Win32Exception supplies only the system message text, and the exception returned
    ''' is an IOException.
    ''' </summary>
    Private Shared Function NewWin32Exception(prefix As String, Optional errorCode As Integer? = Nothing) As Exception
        Dim code As Integer = If(errorCode.HasValue, errorCode.Value, Marshal.GetLastWin32Error())
        Dim message = New Win32Exception(code).Message
        Return New IOException($"{prefix} Windows error {code}: {message}")
    End Function

    ''' <summary>
    ''' Success stays False until the payload has been fully written; DevicePath and Message default
    ''' to empty strings rather than Nothing.
    ''' </summary>
    Friend Class SendResult
        Public Property Success As Boolean
        Public Property BytesSent As Integer
        Public Property PathCount As Integer
        Public Property DevicePath As String = ""
        Public Property Message As String = ""
    End Class

    ''' <summary>
    ''' SetLastError:=True on these imports is what lets GetLastWin32Error report the failure code
    ''' in NewWin32Exception and the enumeration loop.
    ''' </summary>
    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetClassDevs", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiGetClassDevs(ByRef classGuid As Guid,
                                                enumerator As IntPtr,
                                                hwndParent As IntPtr,
                                                flags As UInteger) As IntPtr
    End Function

    <DllImport("setupapi.dll", EntryPoint:="SetupDiEnumDeviceInterfaces", SetLastError:=True)>
    Private Shared Function SetupDiEnumDeviceInterfaces(deviceInfoSet As IntPtr,
                                                        deviceInfoData As IntPtr,
                                                        ByRef interfaceClassGuid As Guid,
                                                        memberIndex As UInteger,
                                                        ByRef deviceInterfaceData As SpDeviceInterfaceData) As Boolean
    End Function

    <DllImport("setupapi.dll", EntryPoint:="SetupDiGetDeviceInterfaceDetail", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiGetDeviceInterfaceDetail(deviceInfoSet As IntPtr,
                                                            ByRef deviceInterfaceData As SpDeviceInterfaceData,
                                                            deviceInterfaceDetailData As IntPtr,
                                                            deviceInterfaceDetailDataSize As Integer,
                                                            ByRef requiredSize As Integer,
                                                            deviceInfoData As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", EntryPoint:="SetupDiDestroyDeviceInfoList", SetLastError:=True)>
    Private Shared Function SetupDiDestroyDeviceInfoList(deviceInfoSet As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' CharSet Unicode makes the marshaller bind the wide-character CreateFileW and pass the device
    ''' path as UTF-16.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateFile", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CreateFile(fileName As String,
                                       desiredAccess As UInteger,
                                       shareMode As UInteger,
                                       securityAttributes As IntPtr,
                                       creationDisposition As UInteger,
                                       flagsAndAttributes As UInteger,
                                       templateFile As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Synchronous write: overlapped is always IntPtr.Zero here, and the byte count comes back
    ''' through numberOfBytesWritten.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="WriteFile", SetLastError:=True)>
    Private Shared Function WriteFile(file As IntPtr,
                                      buffer As Byte(),
                                      numberOfBytesToWrite As UInteger,
                                      ByRef numberOfBytesWritten As UInteger,
                                      overlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="FlushFileBuffers", SetLastError:=True)>
    Private Shared Function FlushFileBuffers(file As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CloseHandle", SetLastError:=True)>
    Private Shared Function CloseHandle(handle As IntPtr) As Boolean
    End Function

End Class
