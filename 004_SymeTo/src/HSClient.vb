Imports OpenNETCF.Windows.Forms
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports System.Reflection
Imports System.Threading

Public Class HSClient

    Public Delegate Sub ServerClosedEventHandler()
    Public Event ServerClosed As ServerClosedEventHandler
    ''' <summary>
    ''' Only one reply is held at a time: each numeric-headed message overwrites both fields, so a
    ''' waiter sees only the latest reply and its own ID must still be there when it polls.
    ''' </summary>
    Private Structure _RetData
        Dim RetData_ID As String
        Dim RetData_Timestamp As DateTime
        Dim RetData_Data As String
    End Structure
    ''' <summary>
    ''' The numeric values stay inside the client; GetCommandString turns each member into the text
    ''' name that goes on the wire as a message's first field.
    ''' </summary>
    Enum ServerCommand
        COMMAND = 1
        BROADCAST = 2
        COMMAND_NOACK = 3
        CONNECT = 10
        DISCONNECT = 20
    End Enum
    ''' <summary>
    ''' Raised from RSSDATACHANGE messages, whose four values follow the first "|" and are separated
    ''' by Chr(3) rather than by "|".
    ''' </summary>
    Public Delegate Sub RSSDataChangeEventHandler(ByVal url As String, ByVal table As String, ByVal item As String, ByVal new_value As String)
    Public Event RSSDataChange As RSSDataChangeEventHandler
    Public Delegate Sub DeviceConfigChangeEventHandler(ByVal dvRef As Integer)
    Public Event DeviceConfigChange As DeviceConfigChangeEventHandler
    Public Delegate Sub DeviceStatusChangeEventHandler(ByVal dvRef As Integer)
    Public Event DeviceStatusChange As DeviceStatusChangeEventHandler
    Public Delegate Sub EventConfigChangeEventHandler(ByVal evRef As Integer)
    Public Event EventConfigChange As EventConfigChangeEventHandler
    ''' <summary>
    ''' The arguments are raised in the order last name then first name, while the wire carries the
    ''' first name before the last name.
    ''' </summary>
    Public Delegate Sub CallerIDInfoEventHandler(ByVal CIDNumber As String, ByVal CIDName As String, ByVal dir_LAST As String, ByVal dir_FIRST As String, ByVal dir_COMPANY As String, ByVal LineNo As Integer)
    Public Event CallerIDInfo As CallerIDInfoEventHandler
    Public Delegate Sub MusicChangeEventEventHandler(ByVal PlugName As String, ByVal APINum As Integer, ByVal MusicChangeType As Integer)
    Public Event MusicChangeEvent As MusicChangeEventEventHandler
    Public Delegate Sub ThermChangeEventEventHandler(ByVal resp As String)
    Public Event ThermChangeEvent As ThermChangeEventEventHandler
    ''' <summary>
    ''' Each ClientRead callback compares its own state object with this field, so replacing or
    ''' clearing the client retires callbacks that belong to the old connection.
    ''' </summary>
    Public WithEvents MyTCPClient As TcpClient
    ''' <summary>
    ''' Starts at 1 and advances only after a successful send, so 0 never names a sent command and
    ''' can mean "nothing sent".
    ''' </summary>
    Private TransID As Integer = 1
    Private PriorTransID As Integer
    Private PriorTransBytes As Byte()
    Private Const TERMINATOR = Chr(2) 'STX character to end the message
    Private RetDataColl As New Collection
    Private Const BUF_SIZE As Integer = 16000
    ''' <summary>
    ''' Holds decoded text received after the last terminator until the rest of that message arrives
    ''' in a later read.
    ''' </summary>
    Private rbuffer As String = ""
    Private rdecoder As Decoder = Encoding.UTF8.GetDecoder
    ''' <summary>
    ''' Set while disconnecting so the read loop and WaitForReturn stop early; ConnectToServer
    ''' clears it again after its own disconnect.
    ''' </summary>
    Private ShuttingDownComm As Boolean
    Private RetData As _RetData
    ''' <summary>
    ''' Signalled after each broadcast is queued so a consumer waiting on it can drain BroadcastQ;
    ''' as an auto-reset event it releases one waiter per signal.
    ''' </summary>
    Public BroadcastAREvent As New AutoResetEvent(False)
    ''' <summary>
    ''' Polls the shared RetData slot every millisecond until its ID equals id, the timeout passes
    ''' or shutdown starts. Replies are written into the slot by ProcessCommand on the read
    ''' callback.
    ''' </summary>
    Private Function WaitForReturn(ByVal id As Integer, ByVal timeout_secs As Integer) As String
        ' With no connection, the result is the same text a timeout gives, so callers need only
        ' one check.
        If NetUtil.Connected = False Then
            Return "WFR Timeout"
        End If
        Dim waitStart As DateTime = Now
        LastError = ""
        Do While DateDiff(DateInterval.Second, waitStart, Now) < timeout_secs And ShuttingDownComm = False
            ' The ID is stored as the text of the reply's first field and is compared as a number,
            ' so "0012" matches id 12.
            If CDbl(RetData.RetData_ID) = id Then
                Return RetData.RetData_Data
            End If
            Thread.Sleep(1)
        Loop
        LastError = "Timeout waiting for reply from server."
        Return "WFR Timeout"
    End Function
    ''' <summary>
    ''' An id of 0 means ServerCmd sent nothing, so an empty string comes back at once instead of
    ''' waiting out the full timeout.
    ''' </summary>
    Public Function GetResponse(ByVal id As Integer, Optional ByVal timeout_secs As Integer = 20) As String
        If id = 0 Then
            Return ""
        End If
        Return WaitForReturn(id, timeout_secs)
    End Function
    ''' <summary>
    ''' Builds "TYPE|TransID|Command|Parameters" plus the terminator and returns the transaction
    ''' number to pass to GetResponse. For example, with TransID 7, ServerCmd(COMMAND, "X", "p")
    ''' sends "COMMAND|7|X|p" &amp; Chr(2) and returns 7.
    ''' </summary>
    Public Function ServerCmd(ByVal CommandType As ServerCommand, ByVal Command As String, Optional ByVal Parameters As String = "") As Integer
        If OffLineMode Then
            Return 0
        End If
        ' With no client, the function leaves without a Return statement, so the caller gets
        ' Integer's default of 0. An exception in the Try leaves it the same way.
        If MyTCPClient Is Nothing Then Exit Function
        Try
            ' While DisableMainTimer is set, for example during a SENDFILE transfer, nothing is
            ' sent and 0 comes back.
            If MyTCPClient.Client.Connected And Not DisableMainTimer Then
                If Me.ServerCmdSend(GetCommandString(CommandType) & "|" & TransID & "|" & Command & "|" & Parameters & TERMINATOR) Then
                    ' The number is kept before the increment so the caller gets the ID that went
                    ' out in this message.
                    Dim ret As Integer = TransID
                    TransID += 1
                    Return ret
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch ex As Exception
        End Try
    End Function
    Private lockobj As New Object
    ''' <summary>
    ''' Asynchronous read callback. It appends the decoded bytes to rbuffer, passes each complete
    ''' message to ProcessCommand, and then posts the next read on the connection passed as state.
    ''' </summary>
    Private Sub ClientRead(ByVal ar As IAsyncResult)
        Dim ret As Integer
        Try
            ' A read of a connection that has since been replaced leaves the new one alone.
            If MyTCPClient Is Nothing Or ar.AsyncState IsNot MyTCPClient Then
                Exit Sub
            End If
            Try
                SyncLock (MyTCPClient.GetStream)
                    ret = MyTCPClient.GetStream.EndRead(ar)
                End SyncLock
            Catch ex As Exception
                ' If EndRead fails outside a shutdown, ret stays 0, and the check below then
                ' treats the failure as a closed connection.
                If ShuttingDownComm Then
                    Exit Sub
                End If
            End Try
            ' A zero-byte read means the server closed its side, so the connection is torn down
            ' and no further read is posted.
            If ret < 1 Then
                DisconnectFromServer()
                Exit Sub
            End If
            ' The decoder keeps the bytes of a character split across two reads for the next one.
            Dim chars(ret) As Char
            ' The char array has one slot more than ret, which is enough because UTF-8 yields at
            ' most one char per byte; GetChars reports how many of those slots were actually
            ' filled.
            rbuffer &= New String(chars, 0, rdecoder.GetChars(buffer, 0, ret, chars, 0))
            ' Example: rbuffer "12|OK" & Chr(2) & "BROAD" gives termPos 6 and message "12|OK", and
            ' "BROAD" waits in rbuffer for the rest of its bytes.
            Dim termPos As Integer = InStr(rbuffer, TERMINATOR)
            Dim msg As String
            Do While termPos > 0
                If ShuttingDownComm Then
                    Exit Sub
                End If
                msg = Left(rbuffer, termPos - 1)
                ' When the terminator is the last character nothing follows it, so the buffer is
                ' emptied instead of calling Mid past its end.
                If termPos + 1 > Len(rbuffer) Then
                    rbuffer = ""
                Else
                    rbuffer = Mid(rbuffer, termPos + 1)
                End If
                ProcessCommand(msg)
                termPos = InStr(rbuffer, TERMINATOR)
            Loop
            ' The next read stays on this read's own connection, even if it was replaced meanwhile.
            CType(ar.AsyncState, TcpClient).GetStream.BeginRead(buffer, 0, BUF_SIZE, AddressOf ClientRead, ar.AsyncState)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Dispatches one message by its first "|"-separated field. Broadcasts, replies and client
    ''' actions are handed to other code through the shared queues or the RetData slot, while file
    ''' transfers, audio and configuration messages are handled here directly.
    ''' </summary>
    Private Sub ProcessCommand(ByRef cmd As String)
        Try
            Dim parts = Split(cmd, "|")
            Dim cmdName As String = parts(0).Trim.ToUpper
            ' During startup this branch is skipped, and because no later branch matches the
            ' BROADCAST name, broadcasts are dropped until startup ends.
            If cmdName = "BROADCAST" And StartingUp = False Then
                gStartup.SetConnectionTimer(TIMER_CONNECT_INTERVAL)
                BroadcastQ.Enqueue(cmd)
                BroadcastAREvent.Set()
                Exit Sub
            End If
            If cmdName = "CLOSE" Then
                RaiseEvent ServerClosed()
                Exit Sub
            End If
            ' The base64 payload in the second field is written as a file next to the executable,
            ' and its path is queued for playback.
            If cmdName = "PLAYMP3" Then
                Dim filebaseo As String = "speakmp3.mp3"
                Dim b64() As Byte = Convert.FromBase64String(parts(1))
                Dim curpath As String = System.IO.Path.GetDirectoryName( _
                 System.Reflection.Assembly.GetExecutingAssembly().GetModules()(0).FullyQualifiedName)
                filebaseo = curpath & "\" & filebaseo
                Dim temp1 As String = filebaseo
                Dim cntr As Integer = 0
                ' Deleting the previous file may fail while it is still in use; the name then
                ' moves to "0speak...", "1speak..." and so on until a name is free or deletable.
                Do While File.Exists(filebaseo)
                    Try
                        IO.File.Delete(filebaseo)
                    Catch ex As Exception
                        filebaseo = temp1.Replace("speak", cntr.ToString & "speak")
                        cntr += 1
                    End Try
                Loop
                Try
                    ' The name has just been freed, so Append mode creates a new file here.
                    Dim fs1 = IO.File.Open(filebaseo, FileMode.Append)
                    fs1.Write(b64, 0, b64.Length)
                    fs1.Flush()
                    fs1.Close()
                Catch ex As Exception
                End Try
                Try
                    AudioPlayQueue.Enqueue(filebaseo)
                Catch ex As Exception
                End Try
                Exit Sub
            End If
            ' Same steps as PLAYMP3, only with the "speakwav.wav" name.
            If cmdName = "PLAYWAV" Then
                Dim filebaseo As String = "speakwav.wav"
                Dim b64() As Byte = Convert.FromBase64String(parts(1))
                Dim curpath As String = System.IO.Path.GetDirectoryName( _
                 System.Reflection.Assembly.GetExecutingAssembly().GetModules()(0).FullyQualifiedName)
                filebaseo = curpath & "\" & filebaseo
                Dim temp1 As String = filebaseo
                Dim cntr As Integer = 0
                Do While File.Exists(filebaseo)
                    Try
                        IO.File.Delete(filebaseo)
                    Catch ex As Exception
                        filebaseo = temp1.Replace("speak", cntr.ToString & "speak")
                        cntr += 1
                    End Try
                Loop
                Try
                    Dim fs1 = IO.File.Open(filebaseo, FileMode.Append)
                    fs1.Write(b64, 0, b64.Length)
                    fs1.Flush()
                    fs1.Close()
                Catch ex As Exception
                End Try
                Try
                    AudioPlayQueue.Enqueue(filebaseo)
                Catch ex As Exception
                End Try
                Exit Sub
            End If
            ' A message whose first field is a number is a reply to a ServerCmd transaction;
            ' everything after the first "|" is stored for WaitForReturn.
            If UBound(parts) > 0 Then
                If IsNumeric(cmdName) Then
                    ' The data is set before the ID, so a waiter that matches the ID already finds
                    ' that reply's data in place.
                    RetData.RetData_Data = Mid(cmd, InStr(cmd, "|") + 1).Trim
                    RetData.RetData_ID = cmdName
                    Exit Sub
                Else
                    ' No Exit Sub follows this call, because HardReset restarts the device.
                    If parts(0).Trim.ToUpper = "RESTARTCLIENT" Then
                        HardReset()
                    End If
                    ' The new configuration name is taken from the third field. Setting the
                    ' connection timer to 1000 and clearing DisableMainTimer let the main loop
                    ' resume and pick up ReloadConfigFile.
                    If parts(0).Trim.ToUpper = "LOADCONFIG" Then
                        Dim newconfigfile As String = parts(2)
                        ReloadConfigFile = newconfigfile
                        gStartup.BackFormMessage("Changing configuration to: " & newconfigfile)
                        gStartup.SetConnectionTimer(1000)
                        NetUtil.DisableMainTimer = False
                        Exit Sub
                    End If
                    ' File transfer in chunks. Field 1 is the mode (create, commit, or anything
                    ' else to append), field 3 is the path and field 4 is the base64 chunk. A
                    ' typical sequence is one create, several appends and then a commit.
                    If parts(0).Trim.ToUpper = "SENDFILE" Then
                        ' Rejects paths that contain a ".." segment, so the file cannot land above
                        ' the root or program folder.
                        If HasParentSegment(parts(3)) Then
                            gStartup.BackFormMessage("Invalid file name: " & parts(3))
                            Exit Sub
                        End If
                        gStartup.RestoreDimLevel()
                        ' While this flag is set, ServerCmd sends nothing; the LOADCONFIG handler
                        ' clears it again.
                        NetUtil.DisableMainTimer = True
                        Dim dest_file As String = parts(3)
                        ' A path starting with "\" is placed under RootPath, and its folders are
                        ' created first. Any other path is taken relative to the executable's
                        ' folder.
                        If dest_file.StartsWith("\") Then
                            Dim last As Integer = dest_file.LastIndexOf("\")
                            Dim path As String = RootPath & dest_file.Substring(0, last)
                            If Not Directory.Exists(path) Then
                                Directory.CreateDirectory(path)
                            End If
                            dest_file = RootPath & dest_file
                        Else
                            Dim curpath As String = System.IO.Path.GetDirectoryName( _
                             System.Reflection.Assembly.GetExecutingAssembly().GetModules()(0).FullyQualifiedName)
                            dest_file = curpath & "\" & dest_file
                        End If
                        Dim fs As IO.FileStream
                        ' On create, the old file is removed first. If it is locked, the chunks go
                        ' to "<name>.update" instead, and the later appends pick that name up.
                        If parts(1).ToLower = "create" Then
                            gStartup.BackFormMessage("Receiving file " & dest_file)
                            Try
                                IO.File.Delete(dest_file)
                            Catch ex As Exception
                                gStartup.BackFormMessage("Cannot delete exisiting file, might be busy, using update file, restart required.")
                                dest_file &= ".update"
                            End Try
                            Try
                                fs = IO.File.Create(dest_file)
                            Catch ex As Exception
                                gStartup.BackFormMessage("Error creating file: " & dest_file & " :" & ex.Message)
                            End Try
                        ElseIf parts(1).ToLower = "commit" Then
                            ' Commit copies a file such as "a.exe.temp" over "a.exe" and removes
                            ' the temp copy. Copy or delete errors are ignored, so the completion
                            ' message is shown either way.
                            If IO.File.Exists(dest_file) Then
                                gStartup.BackFormMessage("Commiting file: " & dest_file)
                                Dim ofile As String = dest_file.Replace(".temp", "")
                                Try
                                    IO.File.Copy(dest_file, ofile, True)
                                    IO.File.Delete(dest_file)
                                Catch ex As Exception

                                End Try
                                gStartup.BackFormMessage("Commit complete: " & dest_file)
                                Exit Sub
                            End If
                        Else
                            ' Appends follow a create that fell back to the ".update" name by
                            ' preferring that file whenever it exists.
                            If IO.File.Exists(dest_file & ".update") Then
                                dest_file &= ".update"
                            End If
                            If IO.File.Exists(dest_file) Then
                                Try
                                    fs = IO.File.Open(dest_file, FileMode.Append)
                                Catch ex As Exception
                                    gStartup.BackFormMessage("Error opening file: " & dest_file & " :" & ex.Message)
                                    Exit Sub
                                End Try
                            Else
                                ' A chunk for a file that was never created is ignored.
                                Exit Sub
                            End If
                        End If
                        Dim b64() As Byte
                        Try
                            ' The status message reports the file's length before this chunk is
                            ' written.
                            b64 = Convert.FromBase64String(parts(4))
                            gStartup.BackFormMessage("Writing file " & fs.Length.ToString)
                            fs.Write(b64, 0, b64.Length)
                            fs.Flush()
                            fs.Close()
                            gStartup.BackFormMessage("Write complete.")
                        Catch ex As Exception
                            gStartup.BackFormMessage("Error writing file: " & ex.Message)
                            Try
                                fs.Close()
                            Catch ex1 As Exception
                            End Try
                            Exit Sub
                        End Try
                        Exit Sub
                    End If
                    ' The host time is parsed from the second field. If parsing fails, HostTime
                    ' keeps its last value, but OrigHostTime and LocalTime are still reset below.
                    If parts(0).Trim.ToUpper = "TIMECHANGE" Then
                        Try
                            util2.HostTime = CDate(parts(1))
                        Catch ex As Exception

                        End Try
                        ' Pairs the host time with the local clock taken at the same moment, so
                        ' the difference between the two clocks can be derived from them.
                        util2.OrigHostTime = util2.HostTime
                        util2.LocalTime = Now
                    End If
                    ' Every message type below is ignored while StartingUp is set.
                    If StartingUp = False Then
                        If parts(0).Trim.ToUpper = "CLIENTACTION" Then
                            Try
                                ClientActionQ.Enqueue(cmd)
                            Catch ex As Exception

                            End Try
                        End If
                        If parts(0).Trim.ToUpper = "RSSDATACHANGE" Then
                            Try
                                ' Example: "RSSDATACHANGE|u" & Chr(3) & "t" & Chr(3) & "i" &
                                ' Chr(3) & "v" raises the event with "u", "t", "i" and "v".
                                Dim arr() As String = Split(cmd.Substring(cmd.IndexOf("|") + 1), Chr(3))
                                RaiseEvent RSSDataChange(arr(0), arr(1), arr(2), arr(3))
                            Catch ex As Exception

                            End Try

                        End If
                        If parts(0).Trim.ToUpper = "DEVICECHANGE" Then
                            ' Val yields 0 for a non-numeric field, so a malformed reference
                            ' becomes 0 instead of throwing.
                            Dim dvRef As Integer = CInt(Val(parts(1).Trim))
                            Try
                                Dim dv As DeviceInfo = Nothing
                                Try
                                    ' Devices are cached under "K" plus their reference. A missing
                                    ' key leaves dv Nothing, and the cache update is then skipped.
                                    dv = HSDevices("K" & dvRef.ToString)
                                Catch ex As Exception
                                    dv = Nothing
                                End Try
                                If Not dv Is Nothing Then
                                    dv.Value = CDbl(parts(3))
                                    dv.Status.ImageFile = parts(4)
                                    dv.Status.Status = parts(5)
                                End If
                            Catch ex As Exception

                            End Try
                            ' The event is raised even when the device is not cached or the update
                            ' failed, so listeners can refresh on their own.
                            Try
                                RaiseEvent DeviceStatusChange(dvRef)
                            Catch ex As Exception

                            End Try
                        End If
                        If parts(0).Trim.ToUpper = "DEVICECONFIGCHANGE" Then
                            Try
                                RaiseEvent DeviceConfigChange(CInt(Val(parts(1).Trim)))
                            Catch ex As Exception

                            End Try
                        End If
                        If parts(0).Trim.ToUpper = "EVENTCONFIGCHANGE" Then
                            Try
                                RaiseEvent EventConfigChange(CInt(Val(parts(1).Trim)))
                            Catch ex As Exception

                            End Try
                        End If
                        ' MUSICCHANGE needs at least four fields: a plugin name that is not blank,
                        ' followed by two numeric fields.
                        If UBound(parts) > 2 Then
                            If parts(0).Trim.ToUpper = "MUSICCHANGE" Then
                                Try
                                    If parts(1) Is Nothing Then
                                        Exit Sub
                                    End If
                                    If parts(1).Trim = "" Then
                                        Exit Sub
                                    End If
                                    If IsNumeric(parts(2).Trim) = False Then
                                        Exit Sub
                                    End If
                                    If IsNumeric(parts(3).Trim) = False Then
                                        Exit Sub
                                    End If
                                    RaiseEvent MusicChangeEvent(parts(1).Trim, CInt(Val(parts(2).Trim)), CInt(Val(parts(3))))
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                        If UBound(parts) > 0 Then
                            ' The thermostat's second field is passed through as one raw string.
                            If parts(0).Trim.ToUpper = "THERMOSTATCHANGE" Then
                                RaiseEvent ThermChangeEvent(parts(1).Trim)
                                Exit Sub
                            End If
                        End If
                        ' CALLERIDINFO needs seven fields: number, name, first name, last name,
                        ' company and line.
                        If UBound(parts) > 5 Then
                            If parts(0).Trim.ToUpper = "CALLERIDINFO" Then
                                Dim CIDNumber As String
                                Dim CIDName As String
                                Dim LineNo As Integer
                                Dim dir_FIRST As String
                                Dim dir_LAST As String
                                Dim dir_COMPANY As String
                                gStartup.RestoreDimLevel()
                                CIDNumber = parts(1).Trim
                                CIDName = parts(2).Trim
                                dir_FIRST = parts(3).Trim
                                dir_LAST = parts(4).Trim
                                dir_COMPANY = parts(5).Trim
                                LineNo = CInt(Val(parts(6).Trim))

                                Try
                                    RaiseEvent CallerIDInfo(CIDNumber, CIDName, dir_LAST, dir_FIRST, dir_COMPANY, LineNo)
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure while parsing or handling a message is stored and shown in a message
            ' box, and the read loop then goes on to the next message.
            InternalError = "Error in ProcessCommand: " & ex.Message
            MsgBox(InternalError)
        End Try
    End Sub
    ''' <summary>
    ''' Splits on both kinds of slash and flags a segment that contains ".." and consists only of
    ''' dots and spaces. For example, "a\..\b" and " .. " are flagged, while "a..b" is not.
    ''' </summary>
    Private Function HasParentSegment(ByVal relPath As String) As Boolean
        For Each segment As String In relPath.Split(New Char() {"\"c, "/"c})
            If segment.IndexOf("..") >= 0 AndAlso segment.Trim(New Char() {" "c, "."c}).Length = 0 Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Sends the text encoded with Encoding.Default. When the socket is not connected, nothing is
    ''' sent and True still comes back.
    ''' </summary>
    Private Function ServerCmdSend(ByVal data As String) As Boolean
        Dim bytes As Byte()
        Try
            LastError = ""
            Dim ret As Integer = 0
            If MyTCPClient.Client.Connected Then
                bytes = System.Text.Encoding.Default.GetBytes(data)
                MyTCPClient.Client.Send(bytes)
            End If
        Catch ex As Exception
            LastError = "Cannot write to stream: " & ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sends raw bytes unchanged and reports failure through LastError and a False result.
    ''' </summary>
    Private Function ServerCmdSend(ByVal bytes As Byte()) As Boolean
        Try
            LastError = ""
            MyTCPClient.Client.Send(bytes, 0, bytes.Length, SocketFlags.None)
        Catch ex As Exception
            LastError = "Cannot write to stream: " & ex.Message
            Return False
        End Try
        Return True
    End Function
    Public LastError As String
    Public InternalError As String
    ''' <summary>
    ''' Holds whole raw BROADCAST messages, terminator removed, for the consumer signalled through
    ''' BroadcastAREvent.
    ''' </summary>
    Public BroadcastQ As New Queue
    ''' <summary>
    ''' Holds whole raw CLIENTACTION messages for other code to process.
    ''' </summary>
    Public ClientActionQ As New Queue
    ''' <summary>
    ''' A VB upper bound of BUF_SIZE gives 16001 bytes, while each read asks for at most BUF_SIZE.
    ''' </summary>
    Private buffer(BUF_SIZE) As Byte
    ''' <summary>
    ''' Any value outside the enumeration becomes "UNKNOWN".
    ''' </summary>
    Private Function GetCommandString(ByRef CMD As ServerCommand) As String
        Select Case CMD
            Case ServerCommand.COMMAND_NOACK
                Return "COMMAND_NOACK"
            Case ServerCommand.COMMAND
                Return "COMMAND"
            Case ServerCommand.CONNECT
                Return "CONNECT"
            Case ServerCommand.DISCONNECT
                Return "DISCONNECT"
            Case ServerCommand.BROADCAST
                Return "BROADCAST"
            Case Else
                Return "UNKNOWN"
        End Select
    End Function
    ''' <summary>
    ''' Replaces any current connection, opens a TCP connection to ip:port and starts the read loop.
    ''' It then sends a CONNECT command with host, instance, client type, version and platform, and
    ''' waits for the server's reply.
    ''' </summary>
    Public Sub ConnectToServer(ByVal ip As String, ByVal port As Integer, ByVal instance_name As String)
        LastError = ""
        Try
            ' DisconnectFromServer sets ShuttingDownComm, so the flag is cleared on the next line
            ' before anything waits on the new connection.
            If MyTCPClient Is Nothing = False Then
                DisconnectFromServer()
            End If
            ShuttingDownComm = False
            MyTCPClient = New TcpClient
            Dim hostEP As New IPEndPoint(IPAddress.Parse(ip), port)
            MyTCPClient.Connect(hostEP)
            Dim dt As DateTime = Now
            ' Pauses about a second after connecting and before the first read and the CONNECT
            ' command.
            Do While DateDiff(DateInterval.Second, dt, Now) < 1
                Thread.Sleep(1)
            Loop
            ' The client itself is passed as state, so ClientRead can recognise callbacks that
            ' belong to an older connection.
            MyTCPClient.GetStream.BeginRead(buffer, 0, BUF_SIZE, AddressOf ClientRead, MyTCPClient)
            Dim connID As Integer = ServerCmd(ServerCommand.CONNECT, "CONNECT", Dns.GetHostName & ":" & instance_name & ":" & NetUtil.Client_Type & ":" & Assembly.GetExecutingAssembly.GetName.Version.ToString & ":" & CInt(NetUtil.Client_Platform))
            Dim resp As String = MyHSClient.GetResponse(connID, 5)
            ' On a timeout, the CONNECT command is sent once more after a two-second pause. The
            ' second result is not checked, and errors are left in LastError.
            If resp = "WFR Timeout" Then
                dt = Now
                Do While DateDiff(DateInterval.Second, dt, Now) < 2
                    Thread.Sleep(1)
                Loop
                connID = ServerCmd(ServerCommand.CONNECT, "CONNECT", Dns.GetHostName & ":" & instance_name & ":" & NetUtil.Client_Type & ":" & Assembly.GetExecutingAssembly.GetName.Version.ToString & ":" & CInt(NetUtil.Client_Platform))
                resp = MyHSClient.GetResponse(connID, 5)
            End If
        Catch ex As Exception
            LastError = "Error connecting: " & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' On Error Resume Next lets each later step run even when an earlier one fails on a
    ''' half-closed socket.
    ''' </summary>
    Public Sub DisconnectFromServer()
        On Error Resume Next
        If MyTCPClient Is Nothing Then Exit Sub
        ' Setting the flag first stops the read loop and any WaitForReturn before the socket goes
        ' away.
        ShuttingDownComm = True
        ' DISCONNECT goes out while the socket is still open. It is sent without waiting for a
        ' reply.
        ServerCmd(ServerCommand.DISCONNECT, "DISCONNECT")
        LastError = ""
        If MyTCPClient.Client.Connected Then
            MyTCPClient.GetStream.Close()
            MyTCPClient.Client.Shutdown(SocketShutdown.Both)
            MyTCPClient.Client.Close()
        End If
        MyTCPClient.Close()
        ' Clearing the field makes any read callback still pending exit without posting another
        ' read.
        MyTCPClient = Nothing
        NetUtil.dteDisconnect = Nothing
    End Sub
    ''' <summary>
    ''' Windows CE kernel call from coredll.dll; HardReset uses it.
    ''' </summary>
    Public Declare Function KernelIoControl Lib "coredll.dll" (ByVal dwIoControlCode As Integer, _
                 ByVal lpInBuf As IntPtr, _
                 ByVal nInBufSize As Integer, _
                 ByVal lpOutBuf As IntPtr, _
                 ByVal nOutBufSize As Integer, _
                 ByRef lpBytesReturned As Integer) _
                 As Integer

    Public Declare Sub SetCleanRebootFlag Lib "coredll.dll" ()
    ''' <summary>
    ''' Sets the clean-reboot flag and then calls KernelIoControl with a fixed control code and no
    ''' buffers. The device is expected to restart, so the call's result is not used.
    ''' </summary>
    Public Sub HardReset()
        Dim Result As Integer = 0
        SetCleanRebootFlag()
        KernelIoControl(&H101003C, IntPtr.Zero, 0, IntPtr.Zero, 0, Result)
    End Sub
End Class
