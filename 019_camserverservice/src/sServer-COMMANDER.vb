Imports System.Data.SqlTypes
Imports System.ComponentModel
Imports solrenor
Imports System.Collections.Concurrent
Imports Windows.Win32.System

Partial Public Class sServer
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Dispatches one parsed client command to its handler while the central lock is held. Index 2
    ''' of values names the command group, index 3 the action, and some groups use index 4 as a
    ''' sub-action, with arguments after that; indices 0 and 1 are not read here. The result goes
    ''' back through valid. It is cleared when the array is too short, when a numeric field fails to
    ''' convert, when a client with no context sends anything but user login, or when a handler
    ''' throws.
    ''' </summary>
    Private Sub clientcommander_Command(ByVal sender As solrenor.BaseCommander, ByVal values() As String, ByVal state As solrenor.BaseCommanderState, ByVal servercontext As Short, ByRef valid As Boolean) Handles clientcommander.Command

        ' Because valid starts True, any exit that does not clear it reports the command as valid
        ' even when no handler ran. Such exits are a failed centrallock, connection status 0, a
        ' failed admin check, or a group or action word that matches no Case.
        valid = True

        ' One flag is shared by every conversion on the chosen path and tested once after each
        ' batch, before the handler call. The final test after the dispatch copies a False value
        ' into valid, so a bad number anywhere makes the command invalid.
        Dim convertok As Boolean = True

        ' When centrallock returns False the whole body is skipped: no handler runs, valid stays
        ' True, and centralunlock is not called, because the unlock sits in the Finally of the Try
        ' nested inside this If.
        If centrallock() Then
          ' Every lookup and handler call below runs between centrallock and centralunlock. The
          ' Finally releases the lock on every way out of this Try, including Exit Sub, Exit
          ' Select and exceptions.
          Try

            ' A connection status of 0 stops processing before the client lookup. valid is left
            ' True, and the Exit Sub still passes through the Finally, so the lock is released.
            If state.connectionstatus = 0 Then

                Exit Sub

            End If

            ' Holds the wrapper for a logged-in client. Some handlers below take this wrapper and
            ' others take its inner clientcontext member, so check each call when changing a
            ' handler's signature.
            Dim clientcontext As belnotec.baseclientcontext = Nothing

            ' The lookup runs only for a positive userinternalid. An id of 0 or less, or an id not
            ' found in clientmainstore, leaves clientcontext as Nothing, which the next test then
            ' handles.
            If state.userinternalid > 0 Then clientmainstore.tryGetValue(state.userinternalid, clientcontext)

            ' This gate lets every later branch except user login use clientcontext without its
            ' own null test. For a client with no context, only the pair "user" "login" gets past
            ' this point.
            If clientcontext Is Nothing Then

                ' Indices 2 and 3 are read here before any UBound test. On an array of fewer than
                ' four elements the read throws, the Catch clears valid, and the Finally still
                ' unlocks.
                If values(2) <> "user" OrElse values(3) <> "login" Then

                    'no need to continue:
                    valid = False : Exit Sub

                End If

            End If

            ' UBound gives the highest index, not the element count, so a test "uvalues < n"
            ' requires at least n + 1 elements. For example, ptz pantilt needs uvalues of 9,
            ' meaning indices 0 through 9, ten elements in all; nine elements give 8 and the
            ' command is marked invalid.
            Dim uvalues As Integer = UBound(values, 1)

            ' Each branch sets valid False on a short array and then uses Exit Select. Exit Select
            ' leaves only the innermost Select, so control falls through the enclosing End Selects
            ' to the final convertok test with nothing else run.
            Select Case values(2)
                ' PTZ movement actions. Every one parses index 4 as a Short and hands the inner
                ' client context to its handler; all remaining fields are numeric and must convert
                ' before the handler is called.
                Case "ptz"
                    ' Index 3 must exist before it is used as the action word. With highest index
                    ' 2, valid becomes False and the nested Select is never reached.
                    If uvalues < 3 Then valid = False

                    If Not valid Then Exit Select

                    Select Case values(3)
                        ' pantilt reads indices 4 through 9 in this order: a Short, three
                        ' Integers, a Long, then an Integer. The highest index must therefore be
                        ' at least 9.
                        Case "pantilt" : If uvalues < 9 Then valid = False

                            If Not valid Then Exit Select

                            ' The six conversions all take the same convertok, and the flag is
                            ' tested only after the last one. A failure reported on any of the six
                            ' fields skips the handler, and the final test then marks the command
                            ' invalid.
                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Long = Converter.tolong(values(8), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)

                            If Not convertok Then Exit Select

                            handleptzpantilt(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8, arg9)

                        ' zoom, focus and runtour share one layout: a Short at 4, Integers at 5
                        ' and 6, a Long at 7 and an Integer at 8, so the highest index must be at
                        ' least 8.
                        Case "zoom" : If uvalues < 8 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)

                            If Not convertok Then Exit Select

                            handleptzzoom(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8)

                        ' Same field layout and minimum as zoom, routed to the focus handler
                        ' instead.
                        Case "focus" : If uvalues < 8 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)

                            If Not convertok Then Exit Select

                            handleptzfocus(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8)

                        ' gotopreset is the widest fixed layout in this group after areazoom. It
                        ' reads a Short at 4, Integers at 5 to 8, a Long at 9 and an Integer at
                        ' 10.
                        Case "gotopreset" : If uvalues < 10 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                            Dim arg9 As Long = Converter.tolong(values(9), convertok)
                            Dim arg10 As Integer = Converter.tointeger(values(10), convertok)

                            If Not convertok Then Exit Select

                            handleptzgotopreset(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8, arg9, arg10)

                        ' Same layout as zoom; only the handler differs.
                        Case "runtour" : If uvalues < 8 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)

                            If Not convertok Then Exit Select

                            handleptzruntour(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8)

                        ' noop has one field fewer than zoom: a Short, an Integer, a Long and an
                        ' Integer at indices 4 to 7.
                        Case "noop" : If uvalues < 7 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)

                            If Not convertok Then Exit Select

                            handleptznoop(clientcontext.clientcontext, arg4, arg5, arg6, arg7)

                        ' autofocus matches the zoom layout except that index 5 is parsed as a
                        ' Boolean flag instead of an Integer.
                        Case "autofocus" : If uvalues < 8 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Boolean = Converter.tobool(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)

                            If Not convertok Then Exit Select

                            handleptzautofocus(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8)

                        ' areazoom needs a highest index of 14. It reads a Short, two Short-parsed
                        ' values, a Double, three Integers, a Long and three Integers, eleven
                        ' fields in all.
                        Case "areazoom" : If uvalues < 14 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            ' Indices 5 and 6 go through the Short converter and are widened into
                            ' Integer variables on assignment. Any value the Short converter
                            ' rejects therefore stops the call, even though the handler receives
                            ' Integers.
                            Dim arg5 As Integer = Converter.toshort(values(5), convertok)
                            Dim arg6 As Integer = Converter.toshort(values(6), convertok)
                            ' Index 7 is the only fractional field among the PTZ actions, so it is
                            ' parsed as a Double.
                            Dim arg7 As Double = Converter.todouble(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                            Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                            Dim arg11 As Long = Converter.tolong(values(11), convertok)
                            Dim arg12 As Integer = Converter.tointeger(values(12), convertok)
                            Dim arg13 As Integer = Converter.tointeger(values(13), convertok)
                            Dim arg14 As Integer = Converter.tointeger(values(14), convertok)

                            If Not convertok Then Exit Select

                            handleptzareazoom(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8, arg9, arg10, arg11, arg12, arg13, arg14)
                    End Select

                ' PTZ configuration actions; only setpreset is recognised, and any other action
                ' word passes through with valid still True.
                Case "ptzconfig"
                    If uvalues < 3 Then valid = False

                    If Not valid Then Exit Select

                    Select Case values(3)
                        ' setpreset requires indices 4 to 9. Index 7 is not converted: it is
                        ' passed to the handler as text, between the Integer at 6 and the Integer
                        ' at 8.
                        Case "setpreset" : If uvalues < 9 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            ' The variable names follow the source index, so the missing arg7
                            ' marks the field passed as a raw string rather than a field that was
                            ' dropped.
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                            Dim arg9 As Long = Converter.tolong(values(9), convertok)

                            If Not convertok Then Exit Select

                            handleptzconfigsetpreset(clientcontext.clientcontext, arg4, arg5, arg6, values(7), arg8, arg9)

                    End Select

                ' remotecontrol has no action word. Index 3 is a Short argument, indices 4 through
                ' 8 go to the handler as strings, and the wrapper rather than its inner context is
                ' passed.
                Case "remotecontrol"

                    If uvalues < 8 Then valid = False

                    If Not valid Then Exit Select

                    ' This is the only numeric field here, so it alone decides convertok for this
                    ' command.
                    Dim arg3 As Short = Converter.toshort(values(3), convertok)

                    If Not convertok Then Exit Select

                    handleremotecontrol(clientcontext, arg3, values(4), values(5), values(6), values(7), values(8))

                ' The only group reachable by a client without a context, because the gate above
                ' admits "user" "login" and nothing else.
                Case "user"

                    If uvalues < 3 Then valid = False

                    If Not valid Then Exit Select

                    Select Case values(3)
                        Case "login"

                            ' login requires indices 4 to 7. Indices 4, 5 and 6 are passed as
                            ' strings and index 7 must convert to an Integer.
                            If uvalues < 7 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            ' The optional trailing field stays empty unless index 8 was sent, so
                            ' a login with highest index 7 is still accepted.
                            Dim loginresellerid As String = ""

                            ' Reading index 8 involves no conversion, so it cannot affect
                            ' convertok.
                            If UBound(values, 1) >= 8 Then loginresellerid = values(8)

                            If Not convertok Then Exit Select

                            ' Login receives the connection state instead of a client context,
                            ' since clientcontext is Nothing for a client not yet logged in. The
                            ' last two arguments are fixed here as an empty string and True.
                            handleuserlogin(state, values(4), values(5), values(6), arg7, loginresellerid, "", True)

                    End Select

                ' dataset commands nest two more words: index 3 must be "get" and index 4 names
                ' the target, so the highest index must be at least 4 before that inner Select.
                Case "dataset"

                    If uvalues < 3 Then valid = False

                    If Not valid Then Exit Select

                    Select Case values(3)

                        Case "get"

                            If uvalues < 4 Then valid = False

                            If Not valid Then Exit Select

                            Select Case values(4)

                                ' server has no minimum beyond index 4, and each optional field
                                ' has its own UBound test. With highest index 5 only the filter is
                                ' read, and sort and cameraid stay 0. Index 7 is never read on
                                ' this path.
                                Case "server"

                                    Dim filter As String = "" : Dim sort As Short = 0 : Dim cameraid As Long = 0
                                    If UBound(values, 1) >= 5 Then filter = values(5)
                                    ' An optional field is converted only when present, so a short
                                    ' command can never fail conversion here. Index 8 sets
                                    ' cameraid even when index 7 was sent and ignored.
                                    If UBound(values, 1) >= 6 Then sort = Converter.toshort(values(6), convertok)
                                    If UBound(values, 1) >= 8 Then cameraid = Converter.tolong(values(8), convertok)

                                    If Not convertok Then Exit Select

                                    handledatasetgetserver(clientcontext, filter, sort, cameraid)

                                ' mserver requires indices 5 to 8, while index 9 is an optional
                                ' limit that stays 0 when absent. Unlike server, the filter, sort,
                                ' offset and camera are all mandatory.
                                Case "mserver"

                                    If uvalues < 8 Then valid = False

                                    If Not valid Then Exit Select

                                    Dim filter As String = values(5)
                                    Dim sort As Short = Converter.toshort(values(6), convertok)
                                    Dim offset As Integer = Converter.tointeger(values(7), convertok)
                                    Dim cameraid As Long = Converter.tolong(values(8), convertok)
                                    Dim limit As Long = 0
                                    If UBound(values, 1) >= 9 Then limit = Converter.tolong(values(9), convertok)

                                    If Not convertok Then Exit Select

                                    ' mserver passes the inner context, while the server branch
                                    ' above passes the wrapper.
                                    handledatasetgetmserver(clientcontext.clientcontext, filter, sort, offset, cameraid, limit)

                            End Select

                    End Select
                ' Media actions cover loading, opening, closing and protecting recorded material.
                ' Each checks its own minimum after the group checks that index 3 exists.
                Case "media"

                    If uvalues < 3 Then valid = False

                    If Not valid Then Exit Select
                    Select Case values(3)
                        ' loadsample requires a highest index of 9 but reads only indices 4 to 8,
                        ' plus the optional indices 10 and 11. Index 9 must be present but is
                        ' never converted or passed on.
                        Case "loadsample" : If uvalues < 9 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                            ' Both optional values default to 0. For example, with highest index
                            ' 10, remoteoffset comes from index 10 and cameraid stays 0; with
                            ' highest index 11 both are read.
                            Dim remoteoffset As Integer = 0 : Dim cameraid As Long = 0

                            If UBound(values, 1) >= 10 Then remoteoffset = Converter.tointeger(values(10), convertok)
                            If UBound(values, 1) >= 11 Then cameraid = Converter.tolong(values(11), convertok)

                            If Not convertok Then Exit Select

                            handlemedialoadsample(clientcontext, arg4, arg5, arg6, arg7, arg8, remoteoffset, cameraid)

                        ' open requires indices 4 to 9, in the order Integer, Long, Short, Long,
                        ' Integer, Integer. Index 10 is an optional offset that defaults to 0.
                        Case "open"

                            If uvalues < 9 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Short = Converter.toshort(values(6), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                            Dim offset As Integer = 0
                            ' This test uses uvalues where neighbouring branches call UBound
                            ' again; both give the same highest index.
                            If uvalues >= 10 Then offset = Converter.tointeger(values(10), convertok)

                            If Not convertok Then Exit Select

                            handlemediaopen(clientcontext, arg4, arg5, arg6, arg7, arg8, arg9, offset)

                        ' close parses the same first five fields as open (Integer, Long, Short,
                        ' Long, Integer) but passes the inner context rather than the wrapper.
                        Case "close"

                            If uvalues < 8 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Short = Converter.toshort(values(6), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)

                            If Not convertok Then Exit Select

                            handlemediaclose(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8)

                        ' loadpreview requires a highest index of 11. Indices 4 to 10 are
                        ' converted and passed, and index 11 is only checked.
                        Case "loadpreview"

                            If uvalues < 11 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Short = Converter.toshort(values(6), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)
                            Dim arg8 As Long = Converter.tolong(values(8), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                            Dim arg10 As Long = Converter.tolong(values(10), convertok)
                            ' The result is discarded, so index 11 never reaches the handler, but
                            ' a failure reported through convertok on it still skips the call and
                            ' makes the command invalid.
                            Converter.tointeger(values(11), convertok)

                            If Not convertok Then Exit Select

                            handlemedialoadpreview(clientcontext, arg4, arg5, arg6, arg7, arg8, arg9, arg10)

                        ' loadsamplem requires a highest index of 12. It reads indices 4 to 9, 11
                        ' and 12, and leaves index 10 unread.
                        Case "loadsamplem"

                            If uvalues < 12 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                            ' The jump from arg9 to arg11 follows the source indices and marks the
                            ' unread index 10.
                            Dim arg11 As Integer = Converter.tointeger(values(11), convertok)
                            Dim arg12 As Long = Converter.tolong(values(12), convertok)

                            If Not convertok Then Exit Select

                            handlemedialoadsamplem(clientcontext, arg4, arg5, arg6, arg7, arg8, arg9, arg11, arg12)

                        ' loadshort takes a Short, two Longs and an Integer at indices 4 to 7.
                        Case "loadshort"

                            If uvalues < 7 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)

                            If Not convertok Then Exit Select

                            handlemedialoadshort(clientcontext, arg4, arg5, arg6, arg7)

                        ' load requires a highest index of 12. Indices 6, 11 and 12 are passed as
                        ' strings, and the rest of indices 4 to 10 are numeric.
                        Case "load"

                            If uvalues < 12 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)
                            Dim arg8 As Long = Converter.tolong(values(8), convertok)
                            Dim arg9 As Long = Converter.tolong(values(9), convertok)
                            Dim arg10 As Integer = Converter.tointeger(values(10), convertok)

                            If Not convertok Then Exit Select

                            handlemediaload(clientcontext, arg4, arg5, values(6), arg7, arg8, arg9, arg10, values(11), values(12))

                        ' loadevents requires a highest index of 10. Indices 4 and 8 are passed as
                        ' strings, and indices 5, 6, 7, 9 and 10 are numeric.
                        Case "loadevents"

                            If uvalues < 10 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                            Dim arg10 As Long = Converter.tolong(values(10), convertok)

                            If Not convertok Then Exit Select

                            handlemedialoadevents(clientcontext.clientcontext, values(4), arg5, arg6, arg7, values(8), arg9, arg10)

                        ' Same layout and minimum as loadevents, routed to the bookmarks handler.
                        Case "loadbookmarks"

                            If uvalues < 10 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                            Dim arg10 As Long = Converter.tolong(values(10), convertok)

                            If Not convertok Then Exit Select

                            handlemedialoadbookmarks(clientcontext.clientcontext, values(4), arg5, arg6, arg7, values(8), arg9, arg10)

                        ' loadeventsm takes a Short followed by three Longs at indices 4 to 7.
                        Case "loadeventsm"

                            If uvalues < 7 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)

                            If Not convertok Then Exit Select

                            handlemedialoadeventsm(clientcontext.clientcontext, arg4, arg5, arg6, arg7)

                        ' loadstats requires a highest index of 8. It reads an Integer, a Long and
                        ' a Boolean at 4 to 6, and passes indices 7 and 8 as strings.
                        Case "loadstats"

                            If uvalues < 8 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Boolean = Converter.tobool(values(6), convertok)

                            If Not convertok Then Exit Select

                            handlemedialoadstats(clientcontext.clientcontext, arg4, arg5, arg6, values(7), values(8))

                        ' loadstatsm never reads index 5. It parses index 6 twice and hands the
                        ' handler both the inner context and the wrapper.
                        Case "loadstatsm"

                            If uvalues < 7 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg6int As Integer = Converter.tointeger(values(6), convertok)
                            ' Both parses of index 6 feed the same convertok, so a failure
                            ' reported by either the Integer or the Long conversion stops the
                            ' call.
                            Dim arg6long As Long = Converter.tolong(values(6), convertok)

                            If Not convertok Then Exit Select

                            handlemedialoadstatsm(clientcontext.clientcontext, clientcontext, arg4, arg6int, arg6long, values(7))

                        ' upload passes index 4 as text and converts index 5 to a Long and index 6
                        ' to an Integer.
                        Case "upload"

                            If uvalues < 6 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)

                            If Not convertok Then Exit Select

                            handlemediaupload(clientcontext, values(4), arg5, arg6)

                        ' smart adds a sub-action at index 4, so index 4 must exist before the
                        ' inner Select.
                        Case "smart"

                            If uvalues < 4 Then valid = False

                            If Not valid Then Exit Select

                            Select Case values(4)

                                ' event requires a highest index of 9: an Integer, a Short, an
                                ' Integer, a Boolean and a Long at indices 5 to 9. The wrapper is
                                ' passed.
                                Case "event"

                                    If uvalues < 9 Then valid = False

                                    If Not valid Then Exit Select

                                    Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                                    Dim arg6 As Short = Converter.toshort(values(6), convertok)
                                    Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                                    Dim arg8 As Boolean = Converter.tobool(values(8), convertok)
                                    Dim arg9 As Long = Converter.tolong(values(9), convertok)

                                    If Not convertok Then Exit Select

                                    handlemediasmartevent(clientcontext, arg5, arg6, arg7, arg8, arg9)

                                ' bookmark and timestamp share one layout: an Integer, a Short, a
                                ' Boolean and a Long at indices 5 to 8.
                                Case "bookmark"

                                    If uvalues < 8 Then valid = False

                                    If Not valid Then Exit Select

                                    Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                                    Dim arg6 As Short = Converter.toshort(values(6), convertok)
                                    Dim arg7 As Boolean = Converter.tobool(values(7), convertok)
                                    Dim arg8 As Long = Converter.tolong(values(8), convertok)

                                    If Not convertok Then Exit Select

                                    handlemediasmartbookmark(clientcontext, arg5, arg6, arg7, arg8)

                                ' Same layout as the bookmark sub-action, routed to the timestamp
                                ' handler.
                                Case "timestamp"

                                    If uvalues < 8 Then valid = False

                                    If Not valid Then Exit Select

                                    Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                                    Dim arg6 As Short = Converter.toshort(values(6), convertok)
                                    Dim arg7 As Boolean = Converter.tobool(values(7), convertok)
                                    Dim arg8 As Long = Converter.tolong(values(8), convertok)

                                    If Not convertok Then Exit Select

                                    handlemediasmarttimestamp(clientcontext, arg5, arg6, arg7, arg8)

                            End Select

                        ' protect takes a Short, two Longs, an Integer and a Long at indices 4 to
                        ' 8, with the wrapper as context.
                        Case "protect"

                            If uvalues < 8 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Long = Converter.tolong(values(8), convertok)

                            If Not convertok Then Exit Select

                            handlemediaprotect(clientcontext, arg4, arg5, arg6, arg7, arg8)

                    End Select

                ' Device actions. The DEVICES admin check is made per action rather than for the
                ' whole group, and some actions (the manual recording ones and
                ' motionconfiguration) have none.
                Case "device"

                    If uvalues < 3 Then valid = False

                    If Not valid Then Exit Select

                    Select Case values(3)
                        ' detect checks the count first and the admin right second. Indices 4 to 6
                        ' are passed as strings, and indices 7 to 10 are converted.
                        Case "detect" : If uvalues < 11 Then valid = False

                            If Not valid Then Exit Select
                            ' A client without the DEVICES right leaves through Exit Select with
                            ' valid still True, so the command is dropped without being reported
                            ' invalid. Every isadminfor and isadminforany test below behaves the
                            ' same way.
                            If Not clientcontext.isadminfor(belnotec.adminsection.DEVICES) Then Exit Select

                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Boolean = Converter.tobool(values(8), convertok)
                            Dim arg9 As Boolean = Converter.tobool(values(9), convertok)
                            Dim arg10 As Boolean = Converter.tobool(values(10), convertok)
                            ' Index 11 is converted only for its effect on convertok; its value is
                            ' discarded and not passed to the handler.
                            Converter.tobool(values(11), convertok)

                            If Not convertok Then Exit Select

                            handledevicedetect(clientcontext.clientcontext, values(4), values(5), values(6), arg7, arg8, arg9, arg10)

                        ' add requires a highest index of 12. Indices 5, 7, 9 and 10 are passed as
                        ' strings, and the class member detectorparams is passed as well, not a
                        ' value taken from the command.
                        Case "add" : If uvalues < 12 Then valid = False

                            If Not valid Then Exit Select
                            If Not clientcontext.isadminfor(belnotec.adminsection.DEVICES) Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                            Dim arg11 As Long = Converter.tolong(values(11), convertok)
                            Dim arg12 As Integer = Converter.tointeger(values(12), convertok)

                            If Not convertok Then Exit Select

                            ' detectorparams is passed in as the class member, not as a value read
                            ' from values.
                            handledeviceadd(clientcontext, arg4, values(5), arg6, values(7), arg8, values(9), values(10), arg11, arg12, detectorparams)

                        ' removebatch takes an identifier string at index 4 and a count at index
                        ' 5.
                        Case "removebatch"

                            If uvalues < 5 Then valid = False

                            If Not valid Then Exit Select
                            If Not clientcontext.isadminfor(belnotec.adminsection.DEVICES) Then Exit Select

                            ' The count is parsed with this local flag rather than convertok. Its
                            ' outcome is never tested, so it does not affect the handler call or
                            ' the final validity test.
                            Dim countok As Boolean = True

                            handleserverdeviceremovebatch(clientcontext, values(4), Converter.tointeger(values(5), countok))

                        ' The DEVICES check here covers every update sub-action at once. Index 4
                        ' names the part of the device being updated.
                        Case "update"

                            If uvalues < 4 Then valid = False

                            If Not valid Then Exit Select
                            If Not clientcontext.isadminfor(belnotec.adminsection.DEVICES) Then Exit Select

                            Select Case values(4)

                                ' symbolicnames takes a Short device field at 5 and passes indices
                                ' 6 and 7 as strings.
                                Case "symbolicnames"

                                    If uvalues < 7 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)

                                    If Not convertok Then Exit Select

                                    handledeviceupdatesymbolicnames(clientcontext.clientcontext, arg5, values(6), values(7))

                                ' videostream requires a highest index of 25. Indices 6, 13 and 20
                                ' are passed as strings, and every other index from 5 to 25 must
                                ' convert to an Integer.
                                Case "videostream"

                                    If uvalues < 25 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                                    Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                                    Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                                    Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                                    Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                                    Dim arg11 As Integer = Converter.tointeger(values(11), convertok)
                                    Dim arg12 As Integer = Converter.tointeger(values(12), convertok)
                                    Dim arg14 As Integer = Converter.tointeger(values(14), convertok)
                                    Dim arg15 As Integer = Converter.tointeger(values(15), convertok)
                                    Dim arg16 As Integer = Converter.tointeger(values(16), convertok)
                                    Dim arg17 As Integer = Converter.tointeger(values(17), convertok)
                                    Dim arg18 As Integer = Converter.tointeger(values(18), convertok)
                                    Dim arg19 As Integer = Converter.tointeger(values(19), convertok)
                                    Dim arg21 As Integer = Converter.tointeger(values(21), convertok)
                                    Dim arg22 As Integer = Converter.tointeger(values(22), convertok)
                                    Dim arg23 As Integer = Converter.tointeger(values(23), convertok)
                                    Dim arg24 As Integer = Converter.tointeger(values(24), convertok)
                                    Dim arg25 As Integer = Converter.tointeger(values(25), convertok)

                                    If Not convertok Then Exit Select

                                    handledeviceupdatevideostream(clientcontext.clientcontext, arg5, values(6), arg7, arg8, arg9, arg10, arg11, arg12, values(13), arg14, arg15, arg16, arg17, arg18, arg19, values(20), arg21, arg22, arg23, arg24, arg25)

                                ' secondstream requires a highest index of 20. Indices 6 and 17
                                ' are strings, and the rest of indices 5 to 20 are Integers.
                                Case "secondstream"

                                    If uvalues < 20 Then valid = False

                                    If Not valid Then Exit Select

                                    Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                                    Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                                    Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                                    Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                                    Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                                    Dim arg11 As Integer = Converter.tointeger(values(11), convertok)
                                    Dim arg12 As Integer = Converter.tointeger(values(12), convertok)
                                    Dim arg13 As Integer = Converter.tointeger(values(13), convertok)
                                    Dim arg14 As Integer = Converter.tointeger(values(14), convertok)
                                    Dim arg15 As Integer = Converter.tointeger(values(15), convertok)
                                    Dim arg16 As Integer = Converter.tointeger(values(16), convertok)
                                    Dim arg18 As Integer = Converter.tointeger(values(18), convertok)
                                    Dim arg19 As Integer = Converter.tointeger(values(19), convertok)
                                    Dim arg20 As Integer = Converter.tointeger(values(20), convertok)

                                    If Not convertok Then Exit Select

                                    handledeviceupdatesecondstream(clientcontext.clientcontext, arg5, values(6), arg7, arg8, arg9, arg10, arg11, arg12, arg13, arg14, arg15, arg16, values(17), arg18, arg19, arg20)

                                ' configuration is the widest command here, with a highest index
                                ' of 29. Indices 6, 7, 12 and 28 are strings, index 14 is a Long,
                                ' and the others are Integers, all handed to the wrapper.
                                Case "configuration"

                                    If uvalues < 29 Then valid = False

                                    If Not valid Then Exit Select

                                    Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                                    Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                                    Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                                    Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                                    Dim arg11 As Integer = Converter.tointeger(values(11), convertok)
                                    Dim arg13 As Integer = Converter.tointeger(values(13), convertok)
                                    Dim arg14 As Long = Converter.tolong(values(14), convertok)
                                    Dim arg15 As Integer = Converter.tointeger(values(15), convertok)
                                    Dim arg16 As Integer = Converter.tointeger(values(16), convertok)
                                    Dim arg17 As Integer = Converter.tointeger(values(17), convertok)
                                    Dim arg18 As Integer = Converter.tointeger(values(18), convertok)
                                    Dim arg19 As Integer = Converter.tointeger(values(19), convertok)
                                    Dim arg20 As Integer = Converter.tointeger(values(20), convertok)
                                    Dim arg21 As Integer = Converter.tointeger(values(21), convertok)
                                    Dim arg22 As Integer = Converter.tointeger(values(22), convertok)
                                    Dim arg23 As Integer = Converter.tointeger(values(23), convertok)
                                    Dim arg24 As Integer = Converter.tointeger(values(24), convertok)
                                    Dim arg25 As Integer = Converter.tointeger(values(25), convertok)
                                    Dim arg26 As Integer = Converter.tointeger(values(26), convertok)
                                    Dim arg27 As Integer = Converter.tointeger(values(27), convertok)
                                    Dim arg29 As Integer = Converter.tointeger(values(29), convertok)

                                    If Not convertok Then Exit Select

                                    handledeviceupdateconfiguration(clientcontext, arg5, values(6), values(7), arg8, arg9, arg10, arg11, values(12), arg13, arg14, arg15, arg16, arg17, arg18, arg19, arg20, arg21, arg22, arg23, arg24, arg25, arg26, arg27, values(28), arg29)

                                ' eventsource requires a highest index of 25. Index 5 and indices
                                ' 8 to 15 are strings; index 6 becomes an enum value and the rest
                                ' are Integers.
                                Case "eventsource"

                                    If uvalues < 25 Then valid = False

                                    If Not valid Then Exit Select

                                    ' CType from Integer to an enum does not check that the number
                                    ' is a declared member. Any integer that converts therefore
                                    ' reaches the handler as a DEVICESOURCE value.
                                    Dim arg6 As belnotec.DEVICESOURCE = CType(Converter.tointeger(values(6), convertok), belnotec.DEVICESOURCE)
                                    Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                                    Dim arg16 As Integer = Converter.tointeger(values(16), convertok)
                                    Dim arg17 As Integer = Converter.tointeger(values(17), convertok)
                                    Dim arg18 As Integer = Converter.tointeger(values(18), convertok)
                                    Dim arg19 As Integer = Converter.tointeger(values(19), convertok)
                                    Dim arg20 As Integer = Converter.tointeger(values(20), convertok)
                                    Dim arg21 As Integer = Converter.tointeger(values(21), convertok)
                                    Dim arg22 As Integer = Converter.tointeger(values(22), convertok)
                                    Dim arg23 As Integer = Converter.tointeger(values(23), convertok)
                                    Dim arg24 As Integer = Converter.tointeger(values(24), convertok)
                                    Dim arg25 As Integer = Converter.tointeger(values(25), convertok)

                                    If Not convertok Then Exit Select

                                    handledeviceupdateeventsource(clientcontext.clientcontext, values(5), arg6, arg7, values(8), values(9), values(10), values(11), values(12), values(13), values(14), values(15), arg16, arg17, arg18, arg19, arg20, arg21, arg22, arg23, arg24, arg25)

                                ' geolocation takes a Short, an Integer and two Doubles at indices
                                ' 5 to 8.
                                Case "geolocation"

                                    If uvalues < 8 Then valid = False

                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                    Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                    Dim arg7 As Double = Converter.todouble(values(7), convertok)
                                    Dim arg8 As Double = Converter.todouble(values(8), convertok)

                                    If Not convertok Then Exit Select

                                    handledeviceupdategeolocation(clientcontext.clientcontext, arg5, arg6, arg7, arg8)

                                ' geosymbol passes index 6 as text between the Short at 5 and the
                                ' numbers at 7 and 8.
                                Case "geosymbol" : If uvalues < 8 Then valid = False

                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                    Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                                    Dim arg8 As Long = Converter.tolong(values(8), convertok)

                                    If Not convertok Then Exit Select

                                    handledeviceupdategeosymbol(clientcontext.clientcontext, arg5, values(6), arg7, arg8)

                                ' address passes indices 6 to 8 as strings and requires a Boolean
                                ' at index 9.
                                Case "address"
                                    If uvalues < 9 Then valid = False

                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                    Dim arg9 As Boolean = Converter.tobool(values(9), convertok)

                                    If Not convertok Then Exit Select

                                    handledeviceupdateaddress(clientcontext.clientcontext, arg5, values(6), values(7), values(8), arg9)

                                ' credentials converts nothing, so convertok cannot change here.
                                ' The three strings at indices 5 to 7 go to the handler with the
                                ' wrapper.
                                Case "credentials"

                                    If uvalues < 7 Then valid = False

                                    If Not valid Then Exit Select

                                    handledeviceupdatecredentials(clientcontext, values(5), values(6), values(7))

                                'devicerecordingrules
                                Case "recordingrules"

                                    ' recordingrules passes index 5 as text and requires Integers
                                    ' at indices 6 to 9.
                                    If uvalues < 9 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                    Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                                    Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                                    Dim arg9 As Integer = Converter.tointeger(values(9), convertok)

                                    If Not convertok Then Exit Select

                                    handledeviceupdaterecordingrules(clientcontext.clientcontext, values(5), arg6, arg7, arg8, arg9)

                                ' transact requires a highest index of 11. Indices 7, 9 and 10 are
                                ' strings, and indices 5, 6, 8 and 11 are numbers.
                                Case "transact"

                                    If uvalues < 11 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                    Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                    Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                                    Dim arg11 As Integer = Converter.tointeger(values(11), convertok)

                                    If Not convertok Then Exit Select

                                    handledeviceupdatetransact(clientcontext.clientcontext, arg5, arg6, values(7), arg8, values(9), values(10), arg11)

                                ' objectdata takes a Short at index 5 and passes index 6
                                ' unchanged.
                                Case "objectdata"

                                    If uvalues < 6 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)

                                    If Not convertok Then Exit Select

                                    handledeviceupdateobjectdata(clientcontext.clientcontext, arg5, values(6))

                                ' cert requires a highest index of 10. Only indices 5 (Short) and
                                ' 8 (Long) are converted; indices 6, 7, 9 and 10 are passed as
                                ' strings.
                                Case "cert"

                                    If uvalues < 10 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                    Dim arg8 As Long = Converter.tolong(values(8), convertok)

                                    If Not convertok Then Exit Select

                                    handledeviceupdatecert(clientcontext.clientcontext, arg5, values(6), values(7), arg8, values(9), values(10))

                            End Select

                        ' virtualport takes a single Short at index 4 and checks the DEVICES right
                        ' before converting it.
                        Case "virtualport"

                            If uvalues < 4 Then valid = False
                            If Not valid Then Exit Select

                            If Not clientcontext.isadminfor(belnotec.adminsection.DEVICES) Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)

                            If Not convertok Then Exit Select

                            handledevicevirtualport(clientcontext.clientcontext, arg4)

                        ' manualrecordingstart has no admin check. It takes a Short, three
                        ' Integers and a Long at indices 4 to 8.
                        Case "manualrecordingstart"

                            If uvalues < 8 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Long = Converter.tolong(values(8), convertok)

                            If Not convertok Then Exit Select

                            handledevicemanualrecordingstart(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8)

                        ' manualrecordingstop takes one Integer fewer than start: a Short, two
                        ' Integers and a Long.
                        Case "manualrecordingstop"

                            If uvalues < 7 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)

                            If Not convertok Then Exit Select

                            handledevicemanualrecordingstop(clientcontext.clientcontext, arg4, arg5, arg6, arg7)

                        ' motionconfiguration has no admin check. Its only sub-action, update,
                        ' passes indices 5 and 10 as strings and requires Integers at 6 to 9, 11
                        ' and 12.
                        Case "motionconfiguration"

                            If uvalues < 4 Then valid = False
                            If Not valid Then Exit Select

                            Select Case values(4)
                                Case "update"

                                    If uvalues < 12 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                    Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                                    Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                                    Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                                    Dim arg11 As Integer = Converter.tointeger(values(11), convertok)
                                    Dim arg12 As Integer = Converter.tointeger(values(12), convertok)

                                    If Not convertok Then Exit Select

                                    handledevicemotionconfigurationupdate(clientcontext, values(5), arg6, arg7, arg8, arg9, values(10), arg11, arg12)

                            End Select

                        ' dynamicevent checks the DEVICES right once for all of its sub-actions,
                        ' which all parse index 5 as a Short and index 6 as an Integer.
                        Case "dynamicevent"

                            If uvalues < 4 Then valid = False
                            If Not valid Then Exit Select
                            If Not clientcontext.isadminfor(belnotec.adminsection.DEVICES) Then Exit Select

                            Select Case values(4)

                                ' load takes the Short at 5 and a Long at 6.
                                Case "load"

                                    If uvalues < 6 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                    Dim arg6 As Long = Converter.tolong(values(6), convertok)

                                    If Not convertok Then Exit Select

                                    handledevicedynamiceventload(clientcontext.clientcontext, arg5, arg6)

                                ' add requires a highest index of 12. Indices 7 to 10 and 12 are
                                ' strings, and index 11 is an Integer.
                                Case "add"

                                    If uvalues < 12 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                    Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                    Dim arg11 As Integer = Converter.tointeger(values(11), convertok)

                                    If Not convertok Then Exit Select

                                    handledevicedynamiceventadd(clientcontext.clientcontext, arg5, arg6, values(7), values(8), values(9), values(10), arg11, values(12))

                                ' update passes indices 7 and 8 as strings and requires an Integer
                                ' at 9.
                                Case "update"

                                    If uvalues < 9 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                    Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                    Dim arg9 As Integer = Converter.tointeger(values(9), convertok)

                                    If Not convertok Then Exit Select

                                    handledevicedynamiceventupdate(clientcontext.clientcontext, arg5, arg6, values(7), values(8), arg9)

                                ' remove takes a Short and two Integers at indices 5 to 7.
                                Case "remove"

                                    If uvalues < 7 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                    Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                    Dim arg7 As Integer = Converter.tointeger(values(7), convertok)

                                    If Not convertok Then Exit Select

                                    handledevicedynamiceventremove(clientcontext.clientcontext, arg5, arg6, arg7)

                            End Select

                        ' complexevent mirrors dynamicevent: a group-level DEVICES check, then
                        ' add, update and remove with a Short at 5 and an Integer at 6.
                        Case "complexevent"

                            If uvalues < 4 Then valid = False
                            If Not valid Then Exit Select
                            If Not clientcontext.isadminfor(belnotec.adminsection.DEVICES) Then Exit Select

                            Select Case values(4)

                                ' add and update share one layout: strings at indices 7 to 10 and
                                ' an Integer at 11.
                                Case "add"

                                    If uvalues < 11 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                    Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                    Dim arg11 As Integer = Converter.tointeger(values(11), convertok)

                                    If Not convertok Then Exit Select

                                    handledevicecomplexeventadd(clientcontext.clientcontext, arg5, arg6, values(7), values(8), values(9), values(10), arg11)

                                Case "update"

                                    If uvalues < 11 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                    Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                    Dim arg11 As Integer = Converter.tointeger(values(11), convertok)

                                    If Not convertok Then Exit Select

                                    handledevicecomplexeventupdate(clientcontext.clientcontext, arg5, arg6, values(7), values(8), values(9), values(10), arg11)

                                ' remove takes a Short and two Integers at indices 5 to 7, the
                                ' same as the dynamicevent remove.
                                Case "remove"

                                    If uvalues < 7 Then valid = False
                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                    Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                    Dim arg7 As Integer = Converter.tointeger(values(7), convertok)

                                    If Not convertok Then Exit Select

                                    handledevicecomplexeventremove(clientcontext.clientcontext, arg5, arg6, arg7)

                            End Select

                        ' import passes index 4 as text and converts a Boolean at 5 and a Short at
                        ' 6.
                        Case "import"

                            If uvalues < 6 Then valid = False
                            If Not valid Then Exit Select
                            If Not clientcontext.isadminfor(belnotec.adminsection.DEVICES) Then Exit Select

                            Dim arg5 As Boolean = Converter.tobool(values(5), convertok)
                            Dim arg6 As Short = Converter.toshort(values(6), convertok)

                            If Not convertok Then Exit Select

                            handledeviceimport(clientcontext, values(4), arg5, arg6)

                    End Select

                ' Dynamic profile actions. The DEVICES right is checked once for the group, and
                ' every action parses index 4 as a Short and passes its other fields as strings.
                Case "dynamicprofile"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select

                    If Not clientcontext.isadminfor(belnotec.adminsection.DEVICES) Then Exit Select

                    Select Case values(3)

                        ' refresh needs only the Short at index 4.
                        Case "refresh"

                            If uvalues < 4 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)

                            If Not convertok Then Exit Select

                            handledynamicprofilerefresh(clientcontext.clientcontext, arg4)

                        ' create passes indices 5 to 7 as strings after the Short.
                        Case "create"

                            If uvalues < 7 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)

                            If Not convertok Then Exit Select

                            handledynamicprofilecreate(clientcontext.clientcontext, arg4, values(5), values(6), values(7))

                        ' remove and load share one layout: the Short at 4 and strings at 5 and 6.
                        Case "remove"

                            If uvalues < 6 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)

                            If Not convertok Then Exit Select

                            handledynamicprofileremove(clientcontext.clientcontext, arg4, values(5), values(6))

                        Case "load"

                            If uvalues < 6 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)

                            If Not convertok Then Exit Select

                            handledynamicprofileload(clientcontext.clientcontext, arg4, values(5), values(6))

                        ' list requires a highest index of 8 but passes only indices 5 to 7 as
                        ' strings.
                        Case "list"

                            If uvalues < 8 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            ' Index 8 is converted only as a check; the value is discarded, but a
                            ' failed conversion still blocks the call.
                            Converter.tobool(values(8), convertok)

                            If Not convertok Then Exit Select

                            handledynamicprofilelist(clientcontext.clientcontext, arg4, values(5), values(6), values(7))

                        ' update and modify pass four strings at indices 5 to 8 after the Short.
                        Case "update"

                            If uvalues < 8 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)

                            If Not convertok Then Exit Select

                            handledynamicprofileupdate(clientcontext.clientcontext, arg4, values(5), values(6), values(7), values(8))

                        ' options passes three strings at indices 5 to 7.
                        Case "options"

                            If uvalues < 7 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)

                            If Not convertok Then Exit Select

                            handledynamicprofileoptions(clientcontext.clientcontext, arg4, values(5), values(6), values(7))

                        Case "modify"

                            If uvalues < 8 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)

                            If Not convertok Then Exit Select

                            handledynamicprofilemodify(clientcontext.clientcontext, arg4, values(5), values(6), values(7), values(8))

                    End Select

                ' Storage actions require the RECORDINGS right, checked once for the group.
                Case "storage"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select
                    If Not clientcontext.isadminfor(belnotec.adminsection.RECORDINGS) Then Exit Select

                    Select Case values(3)
                        ' getdrives reads no arguments, so the group-level test that index 3
                        ' exists is the only count check.
                        Case "getdrives"

                            handlestoragegetdrives(clientcontext.clientcontext)

                    End Select

                ' Recording rule actions, all behind a group-level RECORDINGS check.
                Case "recordingrule"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select
                    If Not clientcontext.isadminfor(belnotec.adminsection.RECORDINGS) Then Exit Select

                    Select Case values(3)

                        ' add requires a highest index of 21. Index 4 and indices 9 to 15 are
                        ' strings, indices 5 to 8 and 16 to 20 are Integers, and index 21 is a
                        ' Boolean.
                        Case "add"

                            If uvalues < 21 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                            Dim arg16 As Integer = Converter.tointeger(values(16), convertok)
                            Dim arg17 As Integer = Converter.tointeger(values(17), convertok)
                            Dim arg18 As Integer = Converter.tointeger(values(18), convertok)
                            Dim arg19 As Integer = Converter.tointeger(values(19), convertok)
                            Dim arg20 As Integer = Converter.tointeger(values(20), convertok)
                            Dim arg21 As Boolean = Converter.tobool(values(21), convertok)

                            If Not convertok Then Exit Select

                            handlerecordingruleadd(clientcontext, values(4), arg5, arg6, arg7, arg8, values(9), values(10), values(11), values(12), values(13), values(14), values(15), arg16, arg17, arg18, arg19, arg20, arg21)

                        ' remove needs only the Integer at index 4.
                        Case "remove"

                            If uvalues < 4 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)

                            If Not convertok Then Exit Select

                            handlerecordingruleremove(clientcontext, arg4)

                        ' exceptions converts nothing and passes indices 4 and 5 as strings with
                        ' the inner context.
                        Case "exceptions"

                            If uvalues < 5 Then valid = False
                            If Not valid Then Exit Select
                            handlerecordingruleexceptions(clientcontext.clientcontext, values(4), values(5))

                    End Select

                ' Media store actions, behind a group-level RECORDINGS check.
                Case "mediastore"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select
                    If Not clientcontext.isadminfor(belnotec.adminsection.RECORDINGS) Then Exit Select

                    Select Case values(3)

                        ' create passes a name at index 4 and converts a Long, two Integers and a
                        ' Boolean at 5 to 8.
                        Case "create"

                            If uvalues < 8 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Boolean = Converter.tobool(values(8), convertok)

                            If Not convertok Then Exit Select

                            handlemediastorecreate(clientcontext, values(4), arg5, arg6, arg7, arg8)

                        ' update takes an Integer, a Long and two Integers at indices 4 to 7.
                        Case "update"

                            If uvalues < 7 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)

                            If Not convertok Then Exit Select

                            handlemediastoreupdate(clientcontext, arg4, arg5, arg6, arg7)

                        Case "remove"

                            If uvalues < 4 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)

                            If Not convertok Then Exit Select

                            handlemediastoreremove(clientcontext, arg4)

                        ' map converts nothing and passes index 4 as text.
                        Case "map"

                            If uvalues < 4 Then valid = False
                            If Not valid Then Exit Select

                            handlemediastoremap(clientcontext.clientcontext, values(4))

                        ' stats converts indices 4 and 6 and passes index 5 as text.
                        Case "stats"

                            If uvalues < 6 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)

                            If Not convertok Then Exit Select

                            handlemediastorestats(clientcontext.clientcontext, arg4, values(5), arg6)

                        ' asyncstatus has no argument and no count check beyond index 3.
                        Case "asyncstatus"

                            handlemediastoreasyncstatus(clientcontext.clientcontext)

                    End Select

                ' Output actions carry no admin check. pulse takes a Short and two Integers at
                ' indices 4 to 6 and passes the wrapper.
                Case "output"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select

                    Select Case values(3)

                        Case "pulse"

                            If uvalues < 6 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)

                            If Not convertok Then Exit Select

                            handleoutputpulse(clientcontext, arg4, arg5, arg6)

                    End Select

                ' System actions, each with its own admin check: restrict needs USERS, backup,
                ' restore and gpu update need any admin right, and dlna needs none.
                Case "system"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select

                    Select Case values(3)

                        ' restrict requires a highest index of 11. It converts an Integer and a
                        ' Long at 4 and 5 and passes indices 6 to 11 as strings.
                        Case "restrict"

                            If uvalues < 11 Then valid = False
                            If Not valid Then Exit Select
                            If Not clientcontext.isadminfor(belnotec.adminsection.USERS) Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)

                            If Not convertok Then Exit Select

                            handlesystemrestrict(clientcontext.clientcontext, arg4, arg5, values(6), values(7), values(8), values(9), values(10), values(11))

                        ' backup reads no arguments and needs only an admin right in any section.
                        Case "backup"

                            If Not clientcontext.isadminforany Then Exit Select

                            handlesystembackup(clientcontext.clientcontext)

                        Case "restore"

                            If uvalues < 5 Then valid = False
                            ' The count test and the admin test are combined here, so a short
                            ' command and a non-admin client both leave at this point.
                            If Not valid OrElse Not clientcontext.isadminforany Then Exit Select

                            handlesystemrestore(clientcontext.clientcontext, values(4), values(5))

                        ' gpu adds a sub-action at index 4, and its admin check sits inside update
                        ' rather than at the gpu level.
                        Case "gpu"

                            If uvalues < 4 Then valid = False
                            If Not valid Then Exit Select

                            Select Case values(4)

                                Case "update"

                                    If uvalues < 7 Then valid = False
                                    If Not valid OrElse Not clientcontext.isadminforany Then Exit Select

                                    Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                                    Dim arg7 As Boolean = Converter.tobool(values(7), convertok)

                                    If Not convertok Then Exit Select

                                    handlesystemgpuupdate(clientcontext.clientcontext, arg5, values(6), arg7)

                            End Select

                        ' dlna has no admin check. It takes a Boolean at index 4 and a string at
                        ' 5.
                        Case "dlna"

                            If uvalues < 5 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Boolean = Converter.tobool(values(4), convertok)

                            If Not convertok Then Exit Select

                            handlesystemdlna(clientcontext.clientcontext, arg4, values(5))
                    End Select

                ' net ping has no arguments and no admin check.
                Case "net"
                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select

                    Select Case values(3)

                        Case "ping"

                            handlenetping(clientcontext.clientcontext)

                    End Select

                ' Metadata actions, none with an admin check.
                Case "metadata"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select

                    Select Case values(3)

                        ' attach and detach share one layout: a Short at index 4 and a string at
                        ' 5.
                        Case "attach"

                            If uvalues < 5 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)

                            If Not convertok Then Exit Select

                            handlemetadataattach(clientcontext.clientcontext, arg4, values(5))

                        Case "detach"

                            If uvalues < 5 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)

                            If Not convertok Then Exit Select

                            handlemetadatadetach(clientcontext.clientcontext, arg4, values(5))

                        ' search requires a highest index of 11. Indices 5 to 7 are strings, and
                        ' indices 4 and 8 to 11 are numbers; the wrapper is passed.
                        Case "search"

                            If uvalues < 11 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Long = Converter.tolong(values(4), convertok)
                            Dim arg8 As Long = Converter.tolong(values(8), convertok)
                            Dim arg9 As Long = Converter.tolong(values(9), convertok)
                            Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                            Dim arg11 As Integer = Converter.tointeger(values(11), convertok)

                            If Not convertok Then Exit Select

                            handlemetadatasearch(clientcontext, arg4, values(5), values(6), values(7), arg8, arg9, arg10, arg11)

                        ' export has the same fields as search plus a string at index 12, and it
                        ' passes the inner context.
                        Case "export"

                            If uvalues < 12 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Long = Converter.tolong(values(4), convertok)
                            Dim arg8 As Long = Converter.tolong(values(8), convertok)
                            Dim arg9 As Long = Converter.tolong(values(9), convertok)
                            Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                            Dim arg11 As Integer = Converter.tointeger(values(11), convertok)

                            If Not convertok Then Exit Select

                            handlemetadataexport(clientcontext.clientcontext, arg4, values(5), values(6), values(7), arg8, arg9, arg10, arg11, values(12))

                    End Select

                ' Object data open and close share one layout: a Short, an Integer and a Long at 4
                ' to 6. open passes the wrapper and close the inner context.
                Case "objectdata"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select

                    Select Case values(3)

                        Case "open"

                            If uvalues < 6 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)

                            If Not convertok Then Exit Select

                            handleobjectdataopen(clientcontext, arg4, arg5, arg6)

                        Case "close"

                            If uvalues < 6 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)

                            If Not convertok Then Exit Select

                            handleobjectdataclose(clientcontext.clientcontext, arg4, arg5, arg6)

                    End Select

                ' systemcode has no action word: index 3 itself is the argument. The LICENSE right
                ' is required.
                Case "systemcode"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select
                    If Not clientcontext.isadminfor(belnotec.adminsection.LICENSE) Then Exit Select

                    handlesystemcode(clientcontext.clientcontext, values(3))

                ' PTZ tour actions, with no admin check.
                Case "ptztour"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select

                    Select Case values(3)

                        ' add takes a Short at index 4 and a string at 5.
                        Case "add"

                            If uvalues < 5 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)

                            If Not convertok Then Exit Select

                            handleptztouradd(clientcontext.clientcontext, arg4, values(5))

                        ' remove reverses add's order: index 4 is an Integer and index 5 a Short.
                        Case "remove"

                            If uvalues < 5 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Short = Converter.toshort(values(5), convertok)

                            If Not convertok Then Exit Select

                            handleptztourremove(clientcontext.clientcontext, arg4, arg5)

                        ' update keeps remove's order and adds a string at 6 and Integers at 7 and
                        ' 8.
                        Case "update"

                            If uvalues < 8 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Short = Converter.toshort(values(5), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)

                            If Not convertok Then Exit Select

                            handleptztourupdate(clientcontext.clientcontext, arg4, arg5, values(6), arg7, arg8)

                    End Select

                ' Face actions, with no admin check. Most pass the wrapper; live passes the inner
                ' context.
                Case "face"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select

                    Select Case values(3)

                        ' live passes index 4 as text and converts a Short and an Integer at 5 and
                        ' 6.
                        Case "live" : If uvalues < 6 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg5 As Short = Converter.toshort(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)

                            If Not convertok Then Exit Select

                            handlefacelive(clientcontext.clientcontext, values(4), arg5, arg6)

                        ' loadlist and loadone share a Short, an Integer and a Long at 4 to 6;
                        ' loadone also requires a Boolean at 7.
                        Case "loadlist" : If uvalues < 6 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)

                            If Not convertok Then Exit Select

                            handlefaceloadlist(clientcontext, arg4, arg5, arg6)

                        Case "loadone" : If uvalues < 7 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)
                            Dim arg7 As Boolean = Converter.tobool(values(7), convertok)

                            If Not convertok Then Exit Select

                            handlefaceloadone(clientcontext, arg4, arg5, arg6, arg7)

                        ' detect requires a highest index of 9 and passes indices 7 and 8 as
                        ' strings.
                        Case "detect" : If uvalues < 9 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Long = Converter.tolong(values(4), convertok)
                            Dim arg5 As Short = Converter.toshort(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)

                            If Not convertok Then Exit Select

                            handlefacedetect(clientcontext, arg4, arg5, arg6, values(7), values(8), arg9)

                        ' search requires a highest index of 13. Index 11 is passed as a string,
                        ' and every other index from 4 to 13 is converted.
                        Case "search" : If uvalues < 13 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Short = Converter.toshort(values(6), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)
                            Dim arg8 As Long = Converter.tolong(values(8), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                            Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                            Dim arg12 As Integer = Converter.tointeger(values(12), convertok)
                            Dim arg13 As Integer = Converter.tointeger(values(13), convertok)

                            If Not convertok Then Exit Select

                            handlefacesearch(clientcontext, arg4, arg5, arg6, arg7, arg8, arg9, arg10, values(11), arg12, arg13)

                        ' searchstop takes a single Long at index 4.
                        Case "searchstop"

                            If uvalues < 4 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Long = Converter.tolong(values(4), convertok)

                            If Not convertok Then Exit Select

                            handlefacesearchstop(clientcontext, arg4)

                    End Select

                ' Add-on actions, nested three or four words deep: index 3 picks the add-on, index
                ' 4 the area, and index 5 often the operation.
                Case "addon"

                    If uvalues < 3 Then valid = False

                    If Not valid Then Exit Select

                    Select Case values(3)

                        ' lpr checks the ADDONS right inside each area rather than for the whole
                        ' add-on, and the mask area has no such check.
                        Case "lpr"

                            If uvalues < 4 Then valid = False

                            If Not valid Then Exit Select

                            Select Case values(4)

                                Case "configuration"

                                    If uvalues < 5 Then valid = False

                                    If Not valid OrElse Not clientcontext.isadminfor(belnotec.adminsection.ADDONS) Then Exit Select

                                    Select Case values(5)

                                        ' read uses no argument beyond index 5, which the area
                                        ' check already guarantees.
                                        Case "read" : handleaddonlprconfigurationread(clientcontext.clientcontext)

                                        ' save requires a highest index of 12 but reads only
                                        ' indices 6 and 11; indices 7 to 10 and 12 must be present
                                        ' but are not used.
                                        Case "save"

                                            If uvalues < 12 Then valid = False
                                            If Not valid Then Exit Select

                                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)

                                            If Not convertok Then Exit Select

                                            handleaddonlprconfigurationsave(clientcontext.clientcontext, arg6, values(11))

                                    End Select

                                ' The device area uses index 5 for the operation and index 6 for a
                                ' Short device field.
                                Case "device"

                                    If uvalues < 5 Then valid = False
                                    If Not valid OrElse Not clientcontext.isadminfor(belnotec.adminsection.ADDONS) Then Exit Select

                                    Select Case values(5)

                                        Case "add"

                                            If uvalues < 6 Then valid = False
                                            If Not valid Then Exit Select

                                            Dim arg6 As Short = Converter.toshort(values(6), convertok)

                                            If Not convertok Then Exit Select

                                            handleaddonlprdeviceadd(clientcontext.clientcontext, arg6)

                                        Case "remove"

                                            If uvalues < 6 Then valid = False
                                            If Not valid Then Exit Select

                                            Dim arg6 As Short = Converter.toshort(values(6), convertok)

                                            If Not convertok Then Exit Select

                                            handleaddonlprdeviceremove(clientcontext.clientcontext, arg6)

                                        ' options requires a highest index of 13. It takes the
                                        ' Short at 6 and seven Integers at indices 7 to 13.
                                        Case "options"

                                            If uvalues < 13 Then valid = False
                                            If Not valid Then Exit Select

                                            Dim arg6 As Short = Converter.toshort(values(6), convertok)
                                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                                            Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                                            Dim arg11 As Integer = Converter.tointeger(values(11), convertok)
                                            Dim arg12 As Integer = Converter.tointeger(values(12), convertok)
                                            Dim arg13 As Integer = Converter.tointeger(values(13), convertok)

                                            If Not convertok Then Exit Select

                                            handleaddonlprdeviceoptions(clientcontext.clientcontext, arg6, arg7, arg8, arg9, arg10, arg11, arg12, arg13)

                                    End Select

                                ' mask has no admin check. It takes a Short at 5 and passes index
                                ' 6 as text.
                                Case "mask"

                                    If uvalues < 6 Then valid = False

                                    If Not valid Then Exit Select

                                    Dim arg5 As Short = Converter.toshort(values(5), convertok)

                                    If Not convertok Then Exit Select

                                    handleaddonlprmask(clientcontext.clientcontext, arg5, values(6))

                                ' license converts nothing, so the convertok test that follows
                                ' cannot fail on this path.
                                Case "license"

                                    If uvalues < 6 Then valid = False
                                    If Not valid OrElse Not clientcontext.isadminfor(belnotec.adminsection.ADDONS) Then Exit Select

                                    If Not convertok Then Exit Select

                                    handleaddonlprlicense(clientcontext.clientcontext, values(5), values(6))

                                ' demo passes the single string at index 5.
                                Case "demo"

                                    If uvalues < 5 Then valid = False
                                    If Not valid OrElse Not clientcontext.isadminfor(belnotec.adminsection.ADDONS) Then Exit Select

                                    If Not convertok Then Exit Select

                                    handleaddonlprdemo(clientcontext.clientcontext, values(5))

                            End Select

                        ' uic follows the lpr structure, with the ADDONS check made per area.
                        Case "uic"

                            If uvalues < 4 Then valid = False
                            If Not valid Then Exit Select

                            Select Case values(4)

                                Case "configuration"

                                    If uvalues < 5 Then valid = False
                                    If Not valid OrElse Not clientcontext.isadminfor(belnotec.adminsection.ADDONS) Then Exit Select

                                    Select Case values(5)

                                        Case "read" : handleaddonuicconfigurationread(clientcontext.clientcontext)

                                        ' save here requires only index 6 and reads that one
                                        ' Integer, unlike the lpr save.
                                        Case "save"

                                            If uvalues < 6 Then valid = False
                                            If Not valid Then Exit Select

                                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)

                                            If Not convertok Then Exit Select

                                            handleaddonuicconfigurationsave(clientcontext.clientcontext, arg6)

                                    End Select

                                Case "device"

                                    If uvalues < 5 Then valid = False
                                    If Not valid OrElse Not clientcontext.isadminfor(belnotec.adminsection.ADDONS) Then Exit Select

                                    Select Case values(5)

                                        Case "add"

                                            If uvalues < 6 Then valid = False
                                            If Not valid Then Exit Select

                                            Dim arg6 As Short = Converter.toshort(values(6), convertok)

                                            If Not convertok Then Exit Select

                                            handleaddonuicdeviceadd(clientcontext.clientcontext, arg6)

                                        Case "remove"

                                            If uvalues < 6 Then valid = False
                                            If Not valid Then Exit Select

                                            Dim arg6 As Short = Converter.toshort(values(6), convertok)

                                            If Not convertok Then Exit Select

                                            handleaddonuicdeviceremove(clientcontext.clientcontext, arg6)

                                        ' Same layout as the lpr device options: a Short at 6 and
                                        ' Integers at 7 to 13.
                                        Case "options"

                                            If uvalues < 13 Then valid = False
                                            If Not valid Then Exit Select

                                            Dim arg6 As Short = Converter.toshort(values(6), convertok)
                                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                                            Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                                            Dim arg11 As Integer = Converter.tointeger(values(11), convertok)
                                            Dim arg12 As Integer = Converter.tointeger(values(12), convertok)
                                            Dim arg13 As Integer = Converter.tointeger(values(13), convertok)

                                            If Not convertok Then Exit Select

                                            handleaddonuicdeviceoptions(clientcontext.clientcontext, arg6, arg7, arg8, arg9, arg10, arg11, arg12, arg13)

                                    End Select

                                ' license checks the count and the ADDONS right in two steps, with
                                ' the same outcome as the combined tests above.
                                Case "license"

                                    If uvalues < 6 Then valid = False
                                    If Not valid Then Exit Select
                                    If Not clientcontext.isadminfor(belnotec.adminsection.ADDONS) Then Exit Select

                                    If Not convertok Then Exit Select

                                    handleaddonuiclicense(clientcontext.clientcontext, values(5), values(6))

                            End Select

                    End Select

                ' Admin e-mail actions require an admin right in any section, checked once for the
                ' group.
                Case "adminemail"

                    If uvalues < 3 Then valid = False
                    If Not valid OrElse Not clientcontext.isadminforany Then Exit Select

                    Select Case values(3)

                        ' createedit converts Integers at 4 and 6 and passes index 5 as text.
                        Case "createedit"

                            If uvalues < 6 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)

                            If Not convertok Then Exit Select

                            handleadminemailcreateedit(clientcontext.clientcontext, arg4, values(5), arg6)

                        Case "remove"

                            If uvalues < 4 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)

                            If Not convertok Then Exit Select

                            handleadminemailremove(clientcontext.clientcontext, arg4)

                        ' notify converts index 4 and passes index 5 as text.
                        Case "notify"

                            If uvalues < 5 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)

                            If Not convertok Then Exit Select

                            handleadminemailnotify(clientcontext.clientcontext, arg4, values(5))

                    End Select

                ' system2 needs any admin right; set passes two strings at indices 4 and 5.
                Case "system2"

                    If uvalues < 3 Then valid = False
                    If Not valid OrElse Not clientcontext.isadminforany Then Exit Select

                    Select Case values(3)

                        Case "set"

                            If uvalues < 5 Then valid = False
                            If Not valid Then Exit Select

                            handlesystem2set(clientcontext.clientcontext, values(4), values(5))

                    End Select

                ' ptzspecial function uses the same layout as ptz pantilt: a Short, three
                ' Integers, a Long and an Integer at indices 4 to 9.
                Case "ptzspecial"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select

                    Select Case values(3)

                        Case "function"

                            If uvalues < 9 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Long = Converter.tolong(values(8), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)

                            If Not convertok Then Exit Select

                            handleptzspecialfunction(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8, arg9)

                    End Select

                ' Time source actions require the DEVICES right, checked once for the group.
                Case "timesource"

                    If uvalues < 3 Then valid = False

                    If valid = False OrElse Not clientcontext.isadminfor(belnotec.adminsection.DEVICES) Then Exit Select

                    Select Case values(3)

                        ' add passes a name at index 4, parses a date at 5 and requires Integers
                        ' at indices 6 to 10.
                        Case "add"

                            If uvalues < 10 Then valid = False
                            If valid = False Then Exit Select

                            ' The date comes from Converter.todate and shares convertok with the
                            ' Integer fields, so an unparsable date stops the call like a bad
                            ' number.
                            Dim arg5 As Date = Converter.todate(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                            Dim arg10 As Integer = Converter.tointeger(values(10), convertok)

                            If Not convertok Then Exit Select

                            handletimesourceadd(clientcontext.clientcontext, values(4), arg5, arg6, arg7, arg8, arg9, arg10)

                        ' update shifts every field one place to fit an Integer at index 4, so its
                        ' highest index must be at least 11.
                        Case "update"

                            If uvalues < 11 Then valid = False
                            If valid = False Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg6 As Date = Converter.todate(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                            Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                            Dim arg11 As Integer = Converter.tointeger(values(11), convertok)

                            If Not convertok Then Exit Select

                            handletimesourceupdate(clientcontext.clientcontext, arg4, values(5), arg6, arg7, arg8, arg9, arg10, arg11)

                        ' remove takes an Integer at index 4 and calls the handler named with the
                        ' server prefix.
                        Case "remove"

                            If uvalues < 4 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)

                            If Not convertok Then Exit Select

                            handleservertimesourceremove(clientcontext.clientcontext, arg4)

                    End Select

                ' discovery requires the DEVICES right; getall reads no arguments.
                Case "discovery"

                    If uvalues < 3 Then valid = False
                    If Not valid OrElse Not clientcontext.isadminfor(belnotec.adminsection.DEVICES) Then Exit Select

                    Select Case values(3)

                        Case "getall" : handlediscoverygetall(clientcontext.clientcontext)

                    End Select

                ' Bookmark actions, with no admin check.
                Case "bookmark"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select

                    Select Case values(3)

                        ' create requires a highest index of 9 and passes indices 7 and 8 as
                        ' strings between the numbers.
                        Case "create"

                            If uvalues < 9 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)

                            If Not convertok Then Exit Select

                            handlebookmarkcreate(clientcontext.clientcontext, arg4, arg5, arg6, values(7), values(8), arg9)

                        ' delete takes a Long, a Short and a Long at 4 to 6, an order different
                        ' from create.
                        Case "delete"

                            If uvalues < 6 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Long = Converter.tolong(values(4), convertok)
                            Dim arg5 As Short = Converter.toshort(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)

                            If Not convertok Then Exit Select

                            handlebookmarkdelete(clientcontext.clientcontext, arg4, arg5, arg6)

                    End Select

                ' Backup task actions require the RECORDINGS right for the whole group.
                Case "backuptask"

                    If uvalues < 3 Then valid = False
                    If Not valid OrElse Not clientcontext.isadminfor(belnotec.adminsection.RECORDINGS) Then Exit Select

                    Select Case values(3)

                        ' create requires a highest index of 16. It passes indices 4 to 7 and 16
                        ' as strings, parses dates at 9 and 11, and requires Integers at the other
                        ' indices.
                        Case "create"

                            If uvalues < 16 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                            Dim arg9 As Date = Converter.todate(values(9), convertok)
                            Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                            Dim arg11 As Date = Converter.todate(values(11), convertok)
                            Dim arg12 As Integer = Converter.tointeger(values(12), convertok)
                            Dim arg13 As Integer = Converter.tointeger(values(13), convertok)
                            Dim arg14 As Integer = Converter.tointeger(values(14), convertok)
                            Dim arg15 As Integer = Converter.tointeger(values(15), convertok)

                            If Not convertok Then Exit Select

                            handlebackuptaskcreate(clientcontext.clientcontext, values(4), values(5), values(6), values(7), arg8, arg9, arg10, arg11, arg12, arg13, arg14, arg15, values(16))

                        ' update prepends an Integer at index 4, so every later field moves up one
                        ' place and the dates sit at 10 and 12.
                        Case "update"

                            If uvalues < 17 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                            Dim arg10 As Date = Converter.todate(values(10), convertok)
                            Dim arg11 As Integer = Converter.tointeger(values(11), convertok)
                            Dim arg12 As Date = Converter.todate(values(12), convertok)
                            Dim arg13 As Integer = Converter.tointeger(values(13), convertok)
                            Dim arg14 As Integer = Converter.tointeger(values(14), convertok)
                            Dim arg15 As Integer = Converter.tointeger(values(15), convertok)
                            Dim arg16 As Integer = Converter.tointeger(values(16), convertok)

                            If Not convertok Then Exit Select

                            handlebackuptaskupdate(clientcontext.clientcontext, arg4, values(5), values(6), values(7), values(8), arg9, arg10, arg11, arg12, arg13, arg14, arg15, arg16, values(17))

                        Case "remove"

                            If uvalues < 4 Then valid = False

                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)

                            If Not convertok Then Exit Select

                            handlebackuptaskremove(clientcontext.clientcontext, arg4)

                    End Select

                ' Camera actions, with no admin check.
                Case "camera"

                    If uvalues < 3 Then valid = False

                    If Not valid Then Exit Select

                    Select Case values(3)

                        ' prepare passes only the string at index 4.
                        Case "prepare"

                            If uvalues < 4 Then valid = False
                            If Not valid Then Exit Select

                            handlecameraprepare(clientcontext.clientcontext, values(4))

                        ' open passes strings at indices 4 and 7 around a Short at 5 and a Long at
                        ' 6.
                        Case "open"

                            If uvalues < 7 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg5 As Short = Converter.toshort(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)

                            If Not convertok Then Exit Select

                            handlecameraopen(clientcontext.clientcontext, values(4), arg5, arg6, values(7))

                        ' close passes the string at 4 and a Short at 5.
                        Case "close"

                            If uvalues < 5 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg5 As Short = Converter.toshort(values(5), convertok)

                            If Not convertok Then Exit Select

                            handlecameraclose(clientcontext.clientcontext, values(4), arg5)

                    End Select

                ' Transaction open and close share one layout: an Integer, a Long, a Short, a Long
                ' and an Integer at indices 4 to 8.
                Case "transact"

                    If uvalues < 3 Then valid = False

                    If Not valid Then Exit Select

                    Select Case values(3)

                        Case "open"

                            If uvalues < 8 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Short = Converter.toshort(values(6), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)

                            If Not convertok Then Exit Select

                            handletransactopen(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8)

                        Case "close"

                            If uvalues < 8 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Short = Converter.toshort(values(6), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)
                            Dim arg8 As Integer = Converter.tointeger(values(8), convertok)

                            If Not convertok Then Exit Select

                            handletransactclose(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8)

                        ' load takes a Short and two Longs at indices 4 to 6 and passes the
                        ' wrapper.
                        Case "load"

                            If uvalues < 6 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)

                            If Not convertok Then Exit Select

                            handletransactload(clientcontext, arg4, arg5, arg6)

                    End Select

                ' Counter actions; open and close share a six-field layout at indices 4 to 9.
                Case "counter"

                    If uvalues < 3 Then valid = False
                    If Not valid Then Exit Select

                    Select Case values(3)

                        Case "open"

                            If uvalues < 9 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Short = Converter.toshort(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Long = Converter.tolong(values(8), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)

                            If Not convertok Then Exit Select

                            handlecounteropen(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8, arg9)

                        Case "close"

                            If uvalues < 9 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)
                            Dim arg6 As Short = Converter.toshort(values(6), convertok)
                            Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                            Dim arg8 As Long = Converter.tolong(values(8), convertok)
                            Dim arg9 As Integer = Converter.tointeger(values(9), convertok)

                            If Not convertok Then Exit Select

                            handlecounterclose(clientcontext.clientcontext, arg4, arg5, arg6, arg7, arg8, arg9)

                        ' load takes a Short, an Integer and two Longs at indices 4 to 7 and
                        ' passes the wrapper.
                        Case "load"

                            If uvalues < 7 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Long = Converter.tolong(values(6), convertok)
                            Dim arg7 As Long = Converter.tolong(values(7), convertok)

                            If Not convertok Then Exit Select

                            handlecounterload(clientcontext, arg4, arg5, arg6, arg7)

                        ' reset takes a Short and two Integers at indices 4 to 6.
                        Case "reset"

                            If uvalues < 6 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Short = Converter.toshort(values(4), convertok)
                            Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                            Dim arg6 As Integer = Converter.tointeger(values(6), convertok)

                            If Not convertok Then Exit Select

                            handlecounterreset(clientcontext.clientcontext, arg4, arg5, arg6)

                        ' web takes an Integer and a Long at indices 4 and 5.
                        Case "web"

                            If uvalues < 5 Then valid = False
                            If Not valid Then Exit Select

                            Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                            Dim arg5 As Long = Converter.tolong(values(5), convertok)

                            If Not convertok Then Exit Select

                            handlecounterweb(clientcontext.clientcontext, arg4, arg5)

                    End Select

                ' neural wraps its actions in If valid Then instead of using Exit Select. With a
                ' short array the inner Select is skipped and control goes straight to the final
                ' convertok test.
                Case "neural"
                    If uvalues < 3 Then valid = False

                    If valid Then

                        Select Case values(3)

                            Case "status"

                                If uvalues < 9 Then valid = False

                                ' Only status requires an admin right in this group; the other
                                ' neural actions have no admin check.
                                If Not valid OrElse Not clientcontext.isadminforany Then Exit Select

                                Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                                Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                                Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                                Dim arg9 As Integer = Converter.tointeger(values(9), convertok)

                                If Not convertok Then Exit Select

                                handleneuralstatus(clientcontext.clientcontext, arg4, arg5, arg6, arg7, values(8), arg9)

                            ' setup requires a highest index of 20. It passes index 4 as text,
                            ' never reads index 6, and requires Integers at 5 and 7 to 20.
                            Case "setup"

                                If uvalues < 20 Then valid = False
                                If Not valid Then Exit Select

                                Dim arg5 As Integer = Converter.tointeger(values(5), convertok)
                                Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                                Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                                Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                                Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                                Dim arg11 As Integer = Converter.tointeger(values(11), convertok)
                                Dim arg12 As Integer = Converter.tointeger(values(12), convertok)
                                Dim arg13 As Integer = Converter.tointeger(values(13), convertok)
                                Dim arg14 As Integer = Converter.tointeger(values(14), convertok)
                                Dim arg15 As Integer = Converter.tointeger(values(15), convertok)
                                Dim arg16 As Integer = Converter.tointeger(values(16), convertok)
                                Dim arg17 As Integer = Converter.tointeger(values(17), convertok)
                                Dim arg18 As Integer = Converter.tointeger(values(18), convertok)
                                Dim arg19 As Integer = Converter.tointeger(values(19), convertok)
                                Dim arg20 As Integer = Converter.tointeger(values(20), convertok)

                                If Not convertok Then Exit Select

                                handleneuralsetup(clientcontext, values(4), arg5, arg7, arg8, arg9, arg10, arg11, arg12, arg13, arg14, arg15, arg16, arg17, arg18, arg19, arg20)

                            ' zones takes a Short at 4, a string at 5 and Integers at 6 and 7.
                            Case "zones"

                                If uvalues < 7 Then valid = False
                                If Not valid Then Exit Select

                                Dim arg4 As Short = Converter.toshort(values(4), convertok)
                                Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                Dim arg7 As Integer = Converter.tointeger(values(7), convertok)

                                If Not convertok Then Exit Select

                                handleneuralzones(clientcontext, arg4, values(5), arg6, arg7)

                            ' eventsource adds a sub-action at index 4 for create, update and
                            ' delete.
                            Case "eventsource"
                                If uvalues < 4 Then valid = False
                                If Not valid Then Exit Select

                                Select Case values(4)
                                    ' create requires a highest index of 21. It passes indices 6
                                    ' and 9 as strings and converts the rest of indices 5 to 21.
                                    Case "create"

                                        If uvalues < 21 Then valid = False
                                        If Not valid Then Exit Select

                                        Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                        Dim arg7 As Integer = Converter.tointeger(values(7), convertok)
                                        Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                                        Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                                        Dim arg11 As Integer = Converter.tointeger(values(11), convertok)
                                        Dim arg12 As Integer = Converter.tointeger(values(12), convertok)
                                        Dim arg13 As Integer = Converter.tointeger(values(13), convertok)
                                        Dim arg14 As Integer = Converter.tointeger(values(14), convertok)
                                        Dim arg15 As Integer = Converter.tointeger(values(15), convertok)
                                        Dim arg16 As Integer = Converter.tointeger(values(16), convertok)
                                        Dim arg17 As Integer = Converter.tointeger(values(17), convertok)
                                        Dim arg18 As Integer = Converter.tointeger(values(18), convertok)
                                        Dim arg19 As Integer = Converter.tointeger(values(19), convertok)
                                        Dim arg20 As Integer = Converter.tointeger(values(20), convertok)
                                        Dim arg21 As Integer = Converter.tointeger(values(21), convertok)

                                        If Not convertok Then Exit Select

                                        handleneuraleventsourcecreate(clientcontext, arg5, values(6), arg7, arg8, values(9), arg10, arg11, arg12, arg13, arg14, arg15, arg16, arg17, arg18, arg19, arg20, arg21)
                                    ' update adds an Integer at index 6, so its strings move to
                                    ' indices 7 and 10 and the highest index must be at least 23.
                                    Case "update"

                                        If uvalues < 23 Then valid = False
                                        If Not valid Then Exit Select

                                        Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                        Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                        Dim arg8 As Integer = Converter.tointeger(values(8), convertok)
                                        Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                                        Dim arg11 As Integer = Converter.tointeger(values(11), convertok)
                                        Dim arg12 As Integer = Converter.tointeger(values(12), convertok)
                                        Dim arg13 As Integer = Converter.tointeger(values(13), convertok)
                                        Dim arg14 As Integer = Converter.tointeger(values(14), convertok)
                                        Dim arg15 As Integer = Converter.tointeger(values(15), convertok)
                                        Dim arg16 As Integer = Converter.tointeger(values(16), convertok)
                                        Dim arg17 As Integer = Converter.tointeger(values(17), convertok)
                                        Dim arg18 As Integer = Converter.tointeger(values(18), convertok)
                                        Dim arg19 As Integer = Converter.tointeger(values(19), convertok)
                                        Dim arg20 As Integer = Converter.tointeger(values(20), convertok)
                                        Dim arg21 As Integer = Converter.tointeger(values(21), convertok)
                                        Dim arg22 As Integer = Converter.tointeger(values(22), convertok)
                                        Dim arg23 As Integer = Converter.tointeger(values(23), convertok)

                                        If Not convertok Then Exit Select

                                        handleneuraleventsourceupdate(clientcontext, arg5, arg6, values(7), arg8, arg9, values(10), arg11, arg12, arg13, arg14, arg15, arg16, arg17, arg18, arg19, arg20, arg21, arg22, arg23)
                                    ' delete takes a Short and two Integers at indices 5 to 7.
                                    Case "delete"

                                        If uvalues < 7 Then valid = False
                                        If Not valid Then Exit Select

                                        Dim arg5 As Short = Converter.toshort(values(5), convertok)
                                        Dim arg6 As Integer = Converter.tointeger(values(6), convertok)
                                        Dim arg7 As Integer = Converter.tointeger(values(7), convertok)

                                        If Not convertok Then Exit Select

                                        handleneuraleventsourcedelete(clientcontext, arg5, arg6, arg7)
                                End Select
                            ' search requires a highest index of 21. Indices 14, 16 and 19 are
                            ' strings, and every other index from 4 to 21 is converted.
                            Case "search"
                                If uvalues < 21 Then valid = False
                                If Not valid Then Exit Select

                                Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                                Dim arg5 As Long = Converter.tolong(values(5), convertok)
                                Dim arg6 As Short = Converter.toshort(values(6), convertok)
                                Dim arg7 As Long = Converter.tolong(values(7), convertok)
                                Dim arg8 As Long = Converter.tolong(values(8), convertok)
                                Dim arg9 As Integer = Converter.tointeger(values(9), convertok)
                                Dim arg10 As Integer = Converter.tointeger(values(10), convertok)
                                Dim arg11 As Integer = Converter.tointeger(values(11), convertok)
                                Dim arg12 As Integer = Converter.tointeger(values(12), convertok)
                                Dim arg13 As Integer = Converter.tointeger(values(13), convertok)
                                Dim arg15 As Integer = Converter.tointeger(values(15), convertok)
                                Dim arg17 As Integer = Converter.tointeger(values(17), convertok)
                                Dim arg18 As Integer = Converter.tointeger(values(18), convertok)
                                Dim arg20 As Integer = Converter.tointeger(values(20), convertok)
                                Dim arg21 As Integer = Converter.tointeger(values(21), convertok)

                                If Not convertok Then Exit Select

                                handleneuralsearch(clientcontext, arg4, arg5, arg6, arg7, arg8, arg9, arg10, arg11, arg12, arg13, values(14), arg15, values(16), arg17, arg18, values(19), arg20, arg21)

                            ' searchstop takes a single Long at index 4, like the face searchstop.
                            Case "searchstop"
                                If uvalues < 4 Then valid = False
                                If Not valid Then Exit Select

                                Dim arg4 As Long = Converter.tolong(values(4), convertok)

                                If Not convertok Then Exit Select

                                handleneuralsearchstop(clientcontext, arg4)

                            ' test nests If blocks instead of using Exit Select. A short array
                            ' skips the conversions, and a failed conversion skips the handler and
                            ' is then caught by the final convertok test.
                            Case "test"
                                If uvalues < 5 Then valid = False

                                If valid Then

                                    Dim arg4 As Integer = Converter.tointeger(values(4), convertok)
                                    Dim arg5 As Integer = Converter.tointeger(values(5), convertok)

                                    If convertok Then handleneuraltest(clientcontext, arg4, arg5)

                                End If

                        End Select

                    End If

            End Select

            ' A conversion failure anywhere on the chosen path becomes valid False here, so the
            ' caller treats bad numbers as an invalid command. This line can only clear valid,
            ' never set it back to True.
            If convertok = False Then valid = convertok

          Catch ex As Exception
            ' A command whose handler throws is invalid: its link ends, the service goes on.
            valid = False
          Finally
            ' The unlock runs after normal completion, after each Exit Sub above and after the
            ' Catch, so each successful centrallock is matched by one centralunlock.
            centralunlock()
          End Try
        End If
    End Sub

End Class
