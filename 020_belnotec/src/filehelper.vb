''' <summary>
''' Wraps FileStream writes, reads, closing, end-of-file and length checks so that most failures
''' come back as False or -1 instead of an exception. FileWrite and FileRead take a position of -1
''' to use the current stream position. Otherwise they seek from the start, but only when the
''' position differs from the current one and does not lie past the current length. FileRead loops
''' until the requested byte count has arrived, so partial reads from the stream are joined into one
''' buffer.
''' </summary>
Public Module FileHelper
    Public Function FileWrite(ByVal stream As System.IO.FileStream, ByVal writebuffer() As Byte) As Boolean
        ' A position of -1 writes the whole buffer, from offset 0, at the current stream position.
        Return FileWrite(stream, -1, writebuffer.Length, writebuffer, 0)
    End Function

    Public Function FileWrite(ByVal stream As System.IO.FileStream, ByVal position As Long, ByVal count As Integer, ByVal writebuffer() As Byte, Optional ByVal writeoffset As Integer = 0) As Boolean
        If stream Is Nothing Then
            Return False
        End If
        '-- Check if the position needs to be set
        If position > -1 Then
            Dim streamposition As Long
            Try
                streamposition = stream.Position
            Catch ex As Exception
                Return False
            End Try
            If position <> streamposition Then
                Try
                    ' A position equal to Length is allowed, so data can be appended at the end,
                    ' while any position beyond it gives False.
                    If position > stream.Length Then
                        Return False
                    End If
                    '-- Set the position
                    stream.Seek(position, System.IO.SeekOrigin.Begin)
                Catch ex As Exception
                    Return False
                End Try
            End If
        End If
        '-- Write the data
        Try
            ' Write either writes all count bytes or throws, so unlike FileRead no loop is needed
            ' here.
            stream.Write(writebuffer, writeoffset, count)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Function FileRead(ByVal stream As System.IO.FileStream, ByVal position As Long, ByVal count As Integer, ByVal readbuffer As Byte(), Optional ByVal readoffset As Integer = 0) As Boolean
        If stream Is Nothing Then
            Return False
        End If
        '-- Check if the position needs to be set
        If position > -1 Then
            Dim streamposition As Long
            Try
                streamposition = stream.Position
            Catch ex As Exception
                Return False
            End Try
            If position <> streamposition Then
                Try
                    ' Seeking to Length is allowed here, but the loop then gets a zero-byte read
                    ' and returns False.
                    If position > stream.Length Then
                        Return False
                    End If
                    '-- Set the position
                    stream.Seek(position, System.IO.SeekOrigin.Begin)
                Catch ex As Exception
                    Return False
                End Try
            End If
        End If
        '-- Read the data
        Do
            Dim read As Integer
            Try
                read = stream.Read(readbuffer, readoffset, count)
            Catch ex As Exception
                Return False
            End Try
            If read = 0 Then
                Return False
            End If
            If read = count Then
                Exit Do
            End If
            readoffset += read
            count -= read
        Loop
        Return True
    End Function

    Public Sub FileClose(ByVal stream As System.IO.FileStream)
        Try
            If stream IsNot Nothing Then
                stream.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function FileIsEOF(ByVal stream As System.IO.FileStream) As Boolean
        Dim result As Boolean
        Try
            ' A failure such as a closed stream or Nothing reports False, the same as not being at
            ' the end.
            result = (stream.Position = stream.Length)
        Catch ex As Exception
            Return False
        End Try
        Return result
    End Function

    Public Function FileLength(ByVal stream As System.IO.FileStream, Optional ByVal checkint As Boolean = False) As Long
        Dim result As Long
        Try
            result = stream.Length
        Catch ex As Exception
            Return -1
        End Try
        ' With checkint, a length too large for an Int32 buffer size gives -1, the same value as a
        ' failed length query.
        If checkint AndAlso result > Int32.MaxValue Then
            result = -1
        End If
        Return result
    End Function

End Module
