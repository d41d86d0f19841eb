Imports solrenor

Namespace seltanex
''' <summary>
''' Settings for one device: the encoding that decodes received bytes, and the start and end markers
''' that frame a transaction.
''' </summary>
Public Class cTransactionSettings
    Public transactencoding As System.Text.Encoding
    Public transactstart As String
    Public transactend As String
End Class

''' <summary>
''' Derived connectors pass raw bytes to handleincomingdata. The text buffer and the open
''' transaction persist between calls, so markers and lines may arrive split over several reads.
''' </summary>
Public MustInherit Class cDataConnector
    ''' <summary>
    ''' After 500 numbered lines a stop and a new start are raised and numbering restarts at 1.
    ''' </summary>
    Private Const MAXTRANSACTIONLINES As Integer = 500
    Private Const MAXSEPARATORLENGTH As Integer = 50
    Private Const MAXLINELENGTH As Integer = 500

    '*** INTERFACE TO THE APPLICATION

    Public Event TransactionStart(deviceid As System.Int16)
    Public Event TransactionStop(deviceid As System.Int16)
    Public Event TransactionLine(deviceid As System.Int16, [step] As Integer, text As String)

    '*** DATA 

    Private maindeviceid As System.Int16
    Private mainsettings As cTransactionSettings
    Private transactdecoder As System.Text.Decoder

    Private transactiontext As System.String = ""
    Private transactionstatus As Boolean
    Private transactionstep As Integer

    '*** INITIALIZE CONNECTOR CLASS

    Public Sub New(deviceid As Int16, settings As cTransactionSettings)
        maindeviceid = deviceid
        mainsettings = settings
    End Sub

    '*** DERIVED CLASSES ALL USE THIS SUBROUTINE TO SIGNAL RECEIVED DATA
    '*** THIS SUBROUTINE HANDLES EXTRACTION OF TRANSACTIONS ETC.

    Protected Sub handleincomingdata(data As Byte(), count As Integer)
        If transactdecoder Is Nothing Then transactdecoder = mainsettings.transactencoding.GetDecoder()
        Dim tempchars(transactdecoder.GetCharCount(data, 0, count) - 1) As Char
        Dim tempdata As System.String = New System.String(tempchars, 0, transactdecoder.GetChars(data, 0, count, tempchars, 0))
        Dim tempcount As Integer

        '*** ADD INCOMING DATA TO BUFFER

        transactiontext = transactiontext & tempdata
        ' The loop ends when pointer reaches this length. pointer is the first buffered character
        ' not yet handled.
        tempcount = transactiontext.Length

        '*** EXTRACT ALL FULL TRANSACTIONS

        Dim begin As Integer
        Dim pointer As Integer = 0
        Dim index As Integer

        Do
            ' transactionstatus stays True between calls, so an open transaction continues in the
            ' next read.
            If Not transactionstatus Then

                '*** FIND START BYTE

                index = transactiontext.IndexOf(mainsettings.transactstart, pointer, StringComparison.Ordinal)
                If index = -1 Then Exit Do

                '*** TRANSACTION START FOUND

                transactionstatus = True
                transactionstep = 1

                RaiseEvent TransactionStart(maindeviceid)

                '*** SET TRANSACTION START TO RIGHT AFTER THE START SEPARATOR

                pointer = index + mainsettings.transactstart.Length

            Else


                '*** FIND STOP BYTE

                If mainsettings.transactend <> "" Then
                    ' With an empty end marker, a transaction ends only when the next start marker
                    ' arrives.
                    index = transactiontext.IndexOf(mainsettings.transactend, pointer, StringComparison.Ordinal)
                    If index > -1 AndAlso (mainsettings.transactstart = "" OrElse transactiontext.IndexOf(mainsettings.transactstart, pointer, index - pointer, StringComparison.Ordinal) = -1) Then

                        '*** END FOUND, EXTRACT TRANSACTION

                        tempdata = transactiontext.Substring(pointer, index - pointer)

                        '*** DIVIDE RECEIVED TRANSACTION IN SEPARATE LINES

                        begin = parsetransactionlines(tempdata, True)

                        ' Text strictly between the start and end markers is reported, and pointer
                        ' then skips the end marker.
                        transactionstatus = False

                        RaiseEvent TransactionStop(maindeviceid)

                        pointer = index + mainsettings.transactend.Length
                        Continue Do
                    End If
                End If

                '*** NO END FOUND, CHECK IF A NEW START CAN BE FOUND

                index = transactiontext.IndexOf(mainsettings.transactstart, pointer, StringComparison.Ordinal)
                ' A new start marker before any end closes the current transaction. pointer stays
                ' on that marker so the next pass opens a new transaction. Without a start marker
                ' only the end marker closes it.
                If index > -1 AndAlso mainsettings.transactstart <> "" Then

                    '*** START FOUND, EXTRACT CURRENT TRANSACTION

                    tempdata = transactiontext.Substring(pointer, index - pointer)

                    '*** DIVIDE RECEIVED TRANSACTION IN SEPARATE LINES

                    begin = parsetransactionlines(tempdata, True)

                    transactionstatus = False

                    RaiseEvent TransactionStop(maindeviceid)

                    pointer = index

                Else

                    '*** NO START FOUND EITHER, FLUSH WHAT IS AVAILABLE UPTO NOW

                    tempdata = transactiontext.Substring(pointer)

                    '*** DIVIDE PARTIAL TRANSACTION IN SEPARATE LINES

                    begin = parsetransactionlines(tempdata, False)

                    ' Only whole lines are reported here. The unfinished last line stays buffered,
                    ' and begin is 0 when no line break has arrived yet.
                    pointer += begin
                    Exit Do

                End If

            End If

        Loop Until pointer = tempcount

        '*** REMOVE USED DATA FROM BUFFER

        If pointer > 0 Then
            transactiontext = transactiontext.Substring(pointer)
        End If

        If Not transactionstatus Then

            '*** SO NO TRANSACTION FOUND, REMOVE TOO MUCH DATA... NOT INTERESTING

            If transactiontext.Length > MAXSEPARATORLENGTH Then
                ' Outside a transaction only the last 50 characters are kept, so a start marker
                ' split across reads still matches. A buffer of 120 characters keeps the final 50.
                transactiontext = transactiontext.Substring(transactiontext.Length - MAXSEPARATORLENGTH)
            End If

        Else

            '*** NO END FOUND IN REASONABLE TIME...

            If transactiontext.Length > MAXLINELENGTH + MAXSEPARATORLENGTH Then
                ' Inside a transaction, more than 550 characters without an end keeps only the
                ' last 50. The dropped text is never reported.
                transactiontext = transactiontext.Substring(transactiontext.Length - MAXSEPARATORLENGTH)
            End If

        End If

    End Sub


    ''' <summary>
    ''' Raises a TransactionLine for each non-blank line. With includelast False, the text after the
    ''' last vbLf is held back. The return value is the number of characters up to and including
    ''' that vbLf, or 0 if there is none. For "A" &amp; vbLf &amp; "B" &amp; vbLf &amp; "C" it
    ''' reports A and B and returns 4.
    ''' </summary>
    Private Function parsetransactionlines(text As String, includelast As Boolean) As Integer
        Dim index As Integer
        Dim count As Integer
        Dim i As Integer

        Dim temptext() As String

        Dim temptransaction As String = StringHelper.SafeReplace(text, vbCr, vbLf, False, False)

        If includelast = False Then
            index = temptransaction.LastIndexOf(vbLf)
            If index = -1 Then Return 0
        Else
            index = text.Length - 1
        End If

        temptext = temptransaction.Split(vbLf)
        count = UBound(temptext)
        If includelast = False Then count -= 1

        For i = 0 To count
            ' Blank lines are skipped and use no step number.
            If temptext(i).Trim <> "" Then
                RaiseEvent TransactionLine(maindeviceid, transactionstep, temptext(i))
                transactionstep += 1
                If transactionstep > MAXTRANSACTIONLINES Then
                    RaiseEvent TransactionStop(maindeviceid)
                    RaiseEvent TransactionStart(maindeviceid)
                    transactionstep = 1
                End If
            End If
        Next

        Return index + 1

    End Function
End Class
End Namespace
