' Stores one large byte stream as numbered block files "<n>.dat" under rootpath, each holding
' BLOCKSIZE bytes of the stream. A position p lives in block Int(p / BLOCKSIZE) + 1, at offset p -
' (block - 1) * BLOCKSIZE. Init rebuilds the per-block lengths from disk. Write and Read map
' positions to blocks and may run into the next block, and SetLength truncates. One block file
' stays open at a time, and the FreeSpace event sets how large each new block file is
' preallocated.
Imports System.IO
Imports solrenor
Imports belnotec

Public Class cBigStream

		''' <summary>
		''' Raised before a new block file is created; the handler sets committed to the size to
		''' preallocate, or to -1 to make Write fail. Values over BLOCKSIZE are capped, and with no
		''' handler it stays 0, so the file starts empty.
		''' </summary>
		Public Event FreeSpace(ByRef committed As Long)

		''' <summary>
		''' Paths are built as rootpath &amp; name, so it needs a trailing separator for files to
		''' land inside the folder.
		''' </summary>
		Public rootpath As String

		Private Const BLOCKSIZE As Long = 10737418240
		Private Const MAXBLOCKS As Long = 26215
		Private Const MAXSIZE As Long = 281481419161600

		Private Const MEDIAEXTENSION As String = ".dat"

		Private sectorsize As Integer
		''' <summary>
		''' Number of the block open in activestream; 0 means none, since blocks start at 1, and
		''' every failure path resets it so the next call reopens.
		''' </summary>
		Private activeblock As Integer
		Private activestream As FileStream
		Private activelength(0 To MAXBLOCKS - 1) As Long

		Private activetotallength As Long

		Public Shared Function ValidateName(path As String) As Boolean
			Dim x As Integer = 0
			ValidateName = validatefilename(path, x)
		End Function

		Public Sub New(path As String, sector As Integer)
			rootpath = path
			sectorsize = sector
		End Sub

		Public Sub Init()
			initialize()
		End Sub

		Public ReadOnly Property Length As Long
			Get
				Length = activetotallength
			End Get
		End Property

		''' <summary>
		''' Writes count bytes plus appendzerobytes zeros at writeposition and returns 0, or -1 on
		''' failure. With overwritesector, the buffer is zero-padded to the next sector boundary.
		''' Example: writeposition = BLOCKSIZE + 100 gives block 2, offset 100, and BLOCKSIZE - 100
		''' bytes of room before spilling to block 3.
		''' </summary>
		Public Function Write(data() As Byte, count As Integer, ByRef writeposition As Long, appendzerobytes As Integer, overwritesector As Boolean) As Integer
			Dim wp As Long = writeposition
			Dim ablock As Integer = Int(wp / BLOCKSIZE) + 1
			Dim iblock As Long = wp - ((ablock - 1) * BLOCKSIZE)
			Dim freespace As Long = BLOCKSIZE - iblock
			Dim blocklen As Long
			Dim tc As Int32 = count + appendzerobytes
			Dim bufferlen As Int32 = tc
			Dim totaldata() As Byte

			If overwritesector Then bufferlen = updatesizetooverwritesector(iblock, tc)

			' ReDim yields zeros, so copying only count bytes leaves the appended and padding
			' bytes zero.
			If bufferlen > count Then
				ReDim totaldata(bufferlen - 1)
				Buffer.BlockCopy(data, 0, totaldata, 0, count)
			Else
				totaldata = data
			End If

			If ablock <> activeblock Then
				If activestream IsNot Nothing Then safeclose(activestream) : activestream = Nothing

				Dim bfile As String = cConvert.ToString(ablock) & MEDIAEXTENSION
				Dim cr As Boolean = True

				If File.Exists(rootpath & bfile) Then
					Try
						activestream = New FileStream(rootpath & bfile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
						cr = False
					Catch ex As Exception
					End Try
				End If

				If cr Then
					cr = False

					Dim bs As Long
					RaiseEvent FreeSpace(bs)
					If bs = -1 Then activeblock = 0 : Return -1

					If bs > BLOCKSIZE Then bs = BLOCKSIZE

					Try
						activestream = New FileStream(rootpath & bfile, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.None)
						activestream.SetLength(bs)
						blocklen = activestream.Length
					Catch ex As Exception
						activeblock = 0
						Return -1
					End Try
					updateblocklength(ablock, blocklen)
				End If
				activeblock = ablock
			End If

			Try
				blocklen = activestream.Length
			Catch ex As Exception
				activeblock = 0
				Return -1
			End Try

			' An offset past the file's current end is refused rather than leaving a gap.
			If iblock > blocklen Then activeblock = 0 : Return -1

			Dim totalfreespace As Int32 = Math.Min(bufferlen, freespace)

			Try
				activestream.Seek(iblock, SeekOrigin.Begin)
				activestream.Write(totaldata, 0, totalfreespace)
				blocklen = activestream.Length
			Catch ex As Exception
				activeblock = 0
				Return -1
			End Try

			updateblocklength(activeblock, blocklen)

			' Advances by tc, not bufferlen, so sector padding never moves the stream position.
			If tc <= totalfreespace Then
				wp += tc
				writeposition += tc
			Else
				wp += totalfreespace
				writeposition += totalfreespace
			End If

			' Everything fit in this block; otherwise the remainder goes to offset 0 of the next
			' block, opened or created as above.
			If freespace >= bufferlen Then Return 0

			ablock += 1
			If activestream IsNot Nothing Then safeclose(activestream) : activestream = Nothing

			Dim m_bfile As String = cConvert.ToString(ablock) & MEDIAEXTENSION
			Dim m_cr As Boolean = True
			If File.Exists(rootpath & m_bfile) Then
				Try
					activestream = New FileStream(rootpath & m_bfile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
					m_cr = False
				Catch ex As Exception
				End Try
			End If

			If m_cr Then
				Dim bs As Long
				RaiseEvent FreeSpace(bs)
				If bs = -1 Then activeblock = 0 : Return -1
				If bs > BLOCKSIZE Then bs = BLOCKSIZE
				Try
					activestream = New FileStream(rootpath & m_bfile, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.None)
					activestream.SetLength(bs)
					blocklen = activestream.Length
				Catch ex As Exception
					activeblock = 0
					Return -1
				End Try
				updateblocklength(ablock, blocklen)
			End If

			activeblock = ablock

			Try
				activestream.Seek(0, SeekOrigin.Begin)
				activestream.Write(totaldata, freespace, bufferlen - freespace)
				blocklen = activestream.Length
			Catch ex As Exception
				activeblock = 0
				Return -1
			End Try

			updateblocklength(activeblock, blocklen)

			If tc > freespace Then
				wp += tc - freespace
				writeposition += tc - freespace
			End If

			Write = 0
		End Function

		''' <summary>
		''' Reads up to count bytes from readposition into buffer at readoffset, returns the bytes
		''' read and advances readposition by them. The active block's stream is reused; other block
		''' files are opened only for this call and closed. A missing block yields 0, or just the
		''' first block's bytes.
		''' </summary>
		Public Function Read(buffer() As Byte, count As Integer, ByRef readposition As Long, Optional readoffset As Integer = 0) As Integer
			Dim ablock As Integer = Int(readposition / BLOCKSIZE) + 1
			Dim iblock As Long = readposition - ((ablock - 1) * BLOCKSIZE)
			Dim freespace As Long = BLOCKSIZE - iblock
			Dim blocklen As Long
			Dim xoc As Integer
			Dim totalfreespace As Integer
			Dim istream As FileStream
			Dim closestream As Boolean

			Dim rfile As String

			If ablock = activeblock Then
				istream = activestream
			Else
				rfile = cConvert.ToString(ablock) & MEDIAEXTENSION
				If Not File.Exists(rootpath & rfile) Then Return 0
				Try
					istream = New FileStream(rootpath & rfile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
				Catch ex As Exception
					Return 0
				End Try
				closestream = True
			End If

			Try
				blocklen = istream.Length
			Catch ex As Exception
				blocklen = -1
			End Try

			' An offset past the block's end, or a failed length query (-1), means nothing to
			' read.
			If iblock > blocklen Then
				If closestream Then safeclose(istream)
				Return 0
			End If

			totalfreespace = Math.Min(count, freespace)

			Try
				istream.Seek(iblock, SeekOrigin.Begin)
				xoc = istream.Read(buffer, readoffset, totalfreespace)
			Catch ex As Exception
				If closestream Then safeclose(istream)
				Return 0
			End Try

			readposition += xoc
			If closestream Then safeclose(istream)

			' A short read means the block's data ended, and a read that fit in this block is
			' complete; only otherwise does it continue into the next block.
			If xoc < totalfreespace Then Return xoc
			If totalfreespace = count Then Return xoc

			closestream = False

			ablock += 1

			If ablock = activeblock Then
				istream = activestream
			Else
				rfile = cConvert.ToString(ablock) & MEDIAEXTENSION
				If Not File.Exists(rootpath & rfile) Then Return freespace
				Try
					istream = New FileStream(rootpath & rfile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
				Catch ex As Exception
					Return freespace
				End Try
				Try
					istream.Seek(0, SeekOrigin.Begin)
				Catch ex As Exception
					safeclose(istream)
					Return freespace
				End Try
				closestream = True
			End If

			totalfreespace = count - freespace

			Try
				istream.Seek(0, SeekOrigin.Begin)
				xoc = istream.Read(buffer, readoffset + freespace, totalfreespace)
			Catch ex As Exception
				If closestream Then safeclose(istream)
				Return freespace
			End Try

			readposition += xoc
			If closestream Then safeclose(istream)

			If xoc < totalfreespace Then Return freespace + xoc
			Return count
		End Function

		Public Sub Close()
			If activestream IsNot Nothing Then safeclose(activestream) : activestream = Nothing
			activeblock = 0
		End Sub

		''' <summary>
		''' Truncates the block holding setposition to its in-block offset, closes the open stream
		''' if it belongs to a later block, and deletes every later block file, recording its length
		''' as 0. Example: BLOCKSIZE + 50 cuts 2.dat to 50 bytes and removes 3.dat onward.
		''' </summary>
		Public Sub SetLength(setposition As Long)
			Dim sp As Long = setposition
			Dim ablock As Integer = Int(sp / BLOCKSIZE) + 1
			Dim iblock As Long = sp - ((ablock - 1) * BLOCKSIZE)
			Dim freespace As Long = BLOCKSIZE - iblock
			Dim blocklen As Long
			Dim ostream As FileStream
			Dim closestream As Boolean

			If ablock = activeblock Then
				ostream = activestream
			Else
				Dim rfile As String = cConvert.ToString(ablock) & MEDIAEXTENSION
				If Not File.Exists(rootpath & rfile) Then GoTo skip
				Try
					ostream = New FileStream(rootpath & rfile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
				Catch ex As Exception
					GoTo skip
				End Try
				closestream = True
			End If

			Try
				ostream.SetLength(iblock)
				blocklen = ostream.Length
			Catch ex As Exception
				'do nothing
			End Try

			updateblocklength(ablock, blocklen)

			If closestream Then safeclose(ostream)

skip:

			If activeblock > ablock Then
				safeclose(activestream) : activestream = Nothing : activeblock = 0
			End If

			Dim files() As String
			Try
				files = Directory.GetFiles(rootpath)
			Catch ex As Exception
				Exit Sub
			End Try

			Dim xob As Integer
			For i = 0 To UBound(files)
				If Not validatefilename(files(i), xob) Then
					Try
						File.Delete(files(i))
					Catch ex As Exception
					End Try
					Continue For
				End If

				If xob > ablock Then
					Try
						File.Delete(files(i))
					Catch ex As Exception
					End Try
					updateblocklength(xob, 0)
				End If
			Next

		End Sub

		Public Sub Remove()
			Close()
			Try
				Directory.Delete(rootpath, True)
			Catch ex As Exception
				'ignore
			End Try
		End Sub

		''' <summary>
		''' Rebuilds activelength and activetotallength from the files on disk, deleting files with
		''' invalid block names; the total is added to without reset, so each further call adds the
		''' lengths again.
		''' </summary>
		Private Sub initialize()
			Dim files() As String
			Try
				files = Directory.GetFiles(rootpath)
			Catch ex As Exception
				Exit Sub
			End Try

			Dim xob As Integer
			For i = 0 To UBound(files)
				If Not validatefilename(files(i), xob) Then
					Try
						File.Delete(files(i))
					Catch ex As Exception
					End Try
					Continue For
				End If

				Try
					activelength(xob - 1) = FileLen(files(i))
				Catch ex As Exception
				End Try

				activetotallength += activelength(xob - 1)
			Next
		End Sub

		Private Sub safeclose(stream As FileStream)
			If stream Is Nothing Then Exit Sub
			Try
				stream.Close()
			Catch ex As Exception
				'do nothing
			End Try
		End Sub

		''' <summary>
		''' Accepts "&lt;number&gt;.dat" with exactly one dot, taken after the last backslash, and a
		''' block number from 1 to MAXBLOCKS. Example: 12.dat gives 12; 12.dat.bak and 0.dat fail.
		''' </summary>
		Private Shared Function validatefilename(fullfilename As String, ByRef blocknumber As Integer) As Boolean
			blocknumber = 0

			Dim i As Integer = fullfilename.LastIndexOf("\"c)
			Dim filename As String
			If i > -1 Then filename = fullfilename.Substring(i + 1) Else filename = fullfilename
			i = filename.IndexOf("."c)
			If i = -1 Then Return False
			Dim j As Integer = filename.LastIndexOf("."c)
			If i <> j Then Return False
			If i = filename.Length - 1 Then Return False
			Dim sb As String = filename.Substring(0, i)
			Dim se As String = filename.Substring(i)
			If se <> MEDIAEXTENSION Then Return False
			If Not CommonShared.ParseValue(sb, blocknumber) Then Return False
			If blocknumber = 0 OrElse blocknumber > MAXBLOCKS Then Return False


			Return True
		End Function

		''' <summary>
		''' Applies the change to the total, e.g. old 100 and new 300 adds 200.
		''' </summary>
		Private Sub updateblocklength(block As Integer, length As Long)
			Dim tmp As Long = activelength(block - 1)
			activelength(block - 1) = length
			activetotallength += length - tmp
		End Sub

		''' <summary>
		''' Returns the bytes from position to the next sector boundary at or past position + size.
		''' Example: position 100, size 50, sectorsize 512 rounds 150 up to 512, giving 412. A
		''' sectorsize of 0 makes the Mod throw.
		''' </summary>
		Private Function updatesizetooverwritesector(position As Long, size As Integer) As Integer
			Dim ep As Long = position + size
			Dim rm As Integer = ep Mod sectorsize
			If rm > 0 Then ep += sectorsize - rm
			Return ep - position
		End Function


	End Class
