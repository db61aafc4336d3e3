' Rewrites the naming strings inside a TrueType font held in a byte array, working directly on
' that array. Randomize finds the name table through FindTableDirectory and makes two passes over
' its records. The first pass replaces family names (ID 1) and name ID 6 strings with random
' letters. The second pass substitutes the new family names inside every other string. It then
' recomputes the name table checksum and the whole-file checkSumAdjustment, and returns the
' old-to-new family name map.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports SAPStudio.Utils.IO

''' <summary>
'''  Randomize the font name
''' </summary>
Public NotInheritable Class FontNameRandomizer
    ''' <summary>
    ''' Keys in ChooseEncoding's (platform &lt;&lt; 16) Or encoding form: pairs (0,0), (0,3), (2,1),
    ''' (3,0) and (3,1) are read as UTF-16 big-endian.
    ''' </summary>
    Private Shared _unicodeIDs As UInteger() = New UInteger() {0%, &H3%, &H20001%, &H30000%, &H30001%}
    ''' <summary>
    ''' SetFileChecksum writes this constant minus the whole-file sum, so the file then sums to this
    ''' constant.
    ''' </summary>
    Private Const TTF_CHECKSUM_MAGIC_NUMBER As ULong = &HB1B0AFBAUL

    Public Shared Function Randomize(ByVal data As Byte()) As Dictionary(Of String, String)
        Dim changes = New Dictionary(Of String, String)()
        ' The stream is writable over the caller's array, so every edit below lands in data
        ' itself.
        Using body = New MemoryStream(data, True)
            Using tbw = New BigEndianBinaryReader(body)
                ' Only sfnt version 1.0 is accepted; other headers raise InvalidDataException
                ' before any write.
                Dim fHeader As TT_FILE_HEADER = ObjectReader(Of TT_FILE_HEADER).Read(tbw)
                If fHeader.uMajorVersion <> 1 OrElse fHeader.uMinorVersion <> 0 Then
                    Throw New InvalidDataException("Not a valid truetype font file")
                End If

                Try
                    ' Modify name
                    Dim dir = FindTableDirectory(tbw, fHeader, TT_TABLE_DIRECTORY.TTTABLETAG_NAME)
                    ' FindTableDirectory leaves the stream at the start of the matching directory
                    ' entry, so this position is where the entry is rewritten later.
                    Dim dirPosition = tbw.BaseStream.Position
                    tbw.BaseStream.Seek(dir.uOffset, SeekOrigin.Begin)
                    Dim nameHeader = ObjectReader(Of TT_NAME_TABLE_HEADER).Read(tbw)
                    ' One 16-byte key serves every string in this call, so equal inputs give equal
                    ' outputs within one run.
                    Dim randomkey = New Byte(15) {}
                    Call New Random().NextBytes(randomkey)
                    ' Records that share a storage offset point at the same bytes; tracking
                    ' offsets stops one string from being transformed twice.
                    Dim offsets = New List(Of UShort)()

                    ' Replace ID 1 and 6 first
                    For i As Integer = 0 To nameHeader.uNRCount - 1
                        Dim nameRecord As TT_NAME_RECORD = ObjectReader(Of TT_NAME_RECORD).Read(tbw)
                        If nameRecord.uNameID <> 1 AndAlso nameRecord.uNameID <> 6 Then
                            Continue For
                        End If

                        ' Captured right after reading the record, so it is the start of the next
                        ' record and the point to return to.
                        Dim refPosition = tbw.BaseStream.Position

                        If offsets.Contains(nameRecord.uStringOffset) Then
                            Continue For
                        End If
                        offsets.Add(nameRecord.uStringOffset)

                        tbw.BaseStream.Seek(dir.uOffset + nameHeader.uStorageOffset + nameRecord.uStringOffset, SeekOrigin.Begin)
                        ' The same encoding decodes and re-encodes the string, so the byte length
                        ' only changes when the letters encode differently.
                        Dim textEncoding = ChooseEncoding(nameRecord.uPlatformID, nameRecord.uEncodingID)
                        Dim name = textEncoding.GetString(tbw.ReadBytes(nameRecord.uStringLength))

                        ' Family names go through changes, so duplicates get the same replacement
                        ' and are reported to the caller; ID 6 strings are transformed but not
                        ' recorded.
                        If nameRecord.uNameID = 1 Then
                            If Not changes.ContainsKey(name) Then
                                changes.Add(name, TransformString(name, randomkey))
                            End If
                            name = changes(name)
                        Else
                            name = TransformString(name, randomkey)
                        End If

                        'but write them to where the original string begin
                        tbw.BaseStream.Seek(-nameRecord.uStringLength, SeekOrigin.Current)
                        Dim resultData = textEncoding.GetBytes(name)
                        tbw.BaseStream.Write(resultData, 0, resultData.Length)

                        ' With an unchanged byte length the record is left alone; otherwise only
                        ' its length field is rewritten, one record size back from refPosition.
                        If nameRecord.uStringLength = resultData.Length Then
                            tbw.BaseStream.Seek(refPosition, SeekOrigin.Begin)
                        Else
                            nameRecord.uStringLength = CUShort(resultData.Length)

                            ' Update the record
                            tbw.BaseStream.Seek(refPosition - Marshal.SizeOf(GetType(TT_NAME_RECORD)), SeekOrigin.Begin)
                            ObjectWriter(Of TT_NAME_RECORD).Write(nameRecord, tbw.BaseStream, False)
                        End If
                    Next


                    ' The second pass restarts at the first record, directly after the name table
                    ' header.
                    tbw.BaseStream.Seek(dir.uOffset + Marshal.SizeOf(GetType(TT_NAME_TABLE_HEADER)), SeekOrigin.Begin)
                    For i As Integer = 0 To nameHeader.uNRCount - 1

                        Dim nameRecord As TT_NAME_RECORD = ObjectReader(Of TT_NAME_RECORD).Read(tbw)
                        If nameRecord.uNameID = 1 OrElse nameRecord.uNameID = 6 Then
                            Continue For
                        End If

                        Dim refPosition = tbw.BaseStream.Position
                        If offsets.Contains(nameRecord.uStringOffset) Then
                            Continue For
                        End If
                        offsets.Add(nameRecord.uStringOffset)

                        tbw.BaseStream.Seek(dir.uOffset + nameHeader.uStorageOffset + nameRecord.uStringOffset, SeekOrigin.Begin)
                        Dim textEncoding = ChooseEncoding(nameRecord.uPlatformID, nameRecord.uEncodingID)
                        Dim name = New StringBuilder(textEncoding.GetString(tbw.ReadBytes(nameRecord.uStringLength)))

                        ' Every recorded family name is replaced wherever it occurs in the string;
                        ' empty keys are skipped because StringBuilder.Replace rejects an empty
                        ' search string.
                        For Each entry As KeyValuePair(Of String, String) In changes
                            If String.IsNullOrEmpty(entry.Key) Then
                                Continue For
                            End If
                            name.Replace(entry.Key, entry.Value)
                        Next

                        'but write them to where the original string begin
                        tbw.BaseStream.Seek(-nameRecord.uStringLength, SeekOrigin.Current)
                        Dim resultData = textEncoding.GetBytes(name.ToString())
                        tbw.BaseStream.Write(resultData, 0, resultData.Length)

                        If nameRecord.uStringLength = resultData.Length Then
                            tbw.BaseStream.Seek(refPosition, SeekOrigin.Begin)
                        Else
                            nameRecord.uStringLength = CUShort(resultData.Length)

                            ' Update the record
                            tbw.BaseStream.Seek(refPosition - Marshal.SizeOf(GetType(TT_NAME_RECORD)), SeekOrigin.Begin)
                            ObjectWriter(Of TT_NAME_RECORD).Write(nameRecord, tbw.BaseStream, False)
                        End If
                    Next

                    ' Calculate the checksum
                    tbw.BaseStream.Seek(dir.uOffset, SeekOrigin.Begin)
                    ' The table checksum covers uLength bytes from the table start and is taken
                    ' after both passes, so it reflects the rewritten strings.
                    dir.uCheckSum = CalculateChecksum(tbw, dir.uLength)

                    ' Rewrite the directory
                    tbw.BaseStream.Seek(dirPosition, SeekOrigin.Begin)
                    ' Written back at dirPosition so the directory entry carries the new checksum
                    ' before the whole-file sum is computed.
                    ObjectWriter(Of TT_TABLE_DIRECTORY).Write(dir, tbw.BaseStream, False)

                    ' Write total checksum
                    SetFileChecksum(tbw, fHeader)

                Catch ex As IOException
                    ' IOExceptions are surfaced as InvalidDataException, with the original kept as
                    ' the inner exception.
                    Throw New InvalidDataException("The font file is corrupted", ex)
                End Try
            End Using
        End Using

        ' Keys are the decoded original family names and values their random replacements; the
        ' result is empty when the font has no ID 1 records.
        Return changes
    End Function

    ''' <summary>
    ''' Scans the directory entries that follow the file header and stops at the first entry whose
    ''' tag matches; with no match, the last entry read is returned.
    ''' </summary>
    Private Shared Function FindTableDirectory(ByVal br As BigEndianBinaryReader, ByVal ttHeader As TT_FILE_HEADER, ByVal tableTag As UInteger) As TT_TABLE_DIRECTORY
        br.BaseStream.Seek(Marshal.SizeOf(GetType(TT_FILE_HEADER)), SeekOrigin.Begin)
        Dim ttDir As TT_TABLE_DIRECTORY
        For i As Integer = 0 To ttHeader.uNumOfTables - 1
            ttDir = ObjectReader(Of TT_TABLE_DIRECTORY).Read(br)
            If ttDir.szTag = tableTag Then
                Exit For
            End If
        Next
        ' Steps back one entry so the caller can overwrite the entry just returned.
        br.BaseStream.Seek(-Marshal.SizeOf(GetType(TT_TABLE_DIRECTORY)), SeekOrigin.Current)

        Return ttDir
    End Function

    Private Shared Function ChooseEncoding(ByVal uPlatformID As UInteger, ByVal uEncodingID As UInteger) As Encoding
        ' Key is (platform << 16) Or encoding, e.g. platform 3, encoding 1 gives &H30001. Matches
        ' are decoded as UTF-16 big-endian and every other pair as the current culture's ANSI code
        ' page, which .NET serves once its code-page provider is registered.
        If Array.IndexOf(_unicodeIDs, uPlatformID << 16 Or uEncodingID) > -1 Then
            Return Encoding.BigEndianUnicode
        End If
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(CultureInfo.CurrentCulture.TextInfo.ANSICodePage)
    End Function

    Private Shared Function TransformString(ByVal str As String, ByVal key As Byte()) As String
        ' A Static local is initialised once; its 52 letters are the whole output alphabet.
        Static chars As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"

        Dim result As New StringBuilder()
        For i As Integer = 0 To str.Length - 1
            Dim code As Integer = Convert.ToInt32(str(i))
            If code > 255 Then
                ' Folds characters above 255 into one byte by XORing their high and low bytes,
                ' e.g. &H4E2D gives &H4E Xor &H2D = &H63.
                code = ((code And &HFF00) >> 8) Xor (code And &HFF)
            End If

            code = code Xor key(i Mod key.Length)
            ' The key repeats every 16 characters. Example: "A" (65) with key byte &H10 gives 81,
            ' and 81 Mod 52 = 29 selects "D"; the output has as many characters as the input.
            result.Append(chars(code Mod chars.Length))
        Next
        Return result.ToString()
    End Function

    Private Shared Function CalculateChecksum(ByVal br As BinaryReader, ByVal len As UInteger) As UInteger
        'reference: http://www.microsoft.com/typography/otspec/recom.htm#checksums
        'but try to avoid mistakes in specification
        Dim sum As ULong = 0
        ' Counts 32-bit words rounding up, e.g. len 10 gives 2.5, hence 3 words.
        Dim nlongs As UInteger = CUInt(Math.Ceiling(len / 4)) ' CeilOf
        Dim buffer = New Byte(3) {}

        For i As Integer = 0 To nlongs - 1
            Array.Clear(buffer, 0, 4)
            Dim fourBytes = br.ReadBytes(4)
            If fourBytes.Length = 0 Then
                'end of stream
                Exit For
            End If
            'copy the fourBytes to buffer
            Array.Copy(fourBytes, buffer, fourBytes.Length)
            ' A short final read is zero-padded at the end, so bytes AB CD count as &HABCD0000.
            ' Reversing lets BitConverter, on little-endian hosts, produce the big-endian value.
            Array.Reverse(buffer)
            sum += BitConverter.ToUInt32(buffer, 0)
            ' Masking keeps the sum modulo 2^32, so the ULong never exceeds UInt32 range.
            sum = sum And &HFFFFFFFFUL ' unsigned integer
        Next

        Return Convert.ToUInt32(sum)
    End Function

    Private Shared Sub SetFileChecksum(ByVal br As BigEndianBinaryReader, ByVal ttHeader As TT_FILE_HEADER)
        ' Find the head table
        Dim ttDir As TT_TABLE_DIRECTORY = FindTableDirectory(br, ttHeader, TT_TABLE_DIRECTORY.TTTABLETAG_HEAD)
        ' offset from the beginning of the table by (4 bytes version, 4 bytes fontVersion)
        br.BaseStream.Seek(ttDir.uOffset + 8, SeekOrigin.Begin)
        ' checkSumAdjustment is zeroed first because the whole-file sum below includes it.
        br.BaseStream.Write(New Byte(3) {}, 0, 4)

        br.BaseStream.Seek(0, SeekOrigin.Begin)
        Dim sum = CalculateChecksum(br, CUInt(br.BaseStream.Length))

        ' Adding 2^32 before subtracting keeps the unsigned arithmetic from going negative; the
        ' mask then reduces (magic - sum) modulo 2^32.
        Dim checksum As Byte() = BitConverter.GetBytes(CUInt(TTF_CHECKSUM_MAGIC_NUMBER + &H100000000UL - sum And &HFFFFFFFFUL))
        ' Reversed so the value is stored big-endian, as the rest of the file is.
        Array.Reverse(checksum)
        br.BaseStream.Seek(ttDir.uOffset + 8, SeekOrigin.Begin)
        br.BaseStream.Write(checksum, 0, 4)
    End Sub

End Class

#Region "TTF Data Structure"
''' <summary>
''' TTF File Header
''' </summary>
Public Structure TT_FILE_HEADER
    ''' <summary>
    ''' Six UInt16 fields make Marshal.SizeOf 12 bytes, the offset where FindTableDirectory starts
    ''' reading directory entries.
    ''' </summary>
    Dim uMajorVersion As UInt16         ' Usually 1
    Dim uMinorVersion As UInt16         ' Usually 0
    Dim uNumOfTables As UInt16          ' Number of tables in this file
    Dim uSearchRange As UInt16          ' 2^n that is less than or equal to uNumOfTables
    Dim uEntrySelector As UInt16        ' n from 2^n
    Dim uRangeShift As UInt16           ' uNumOfTables - uSearchRange
End Structure

''' <summary>
''' TTF Table directory
''' </summary>
Public Structure TT_TABLE_DIRECTORY
    ''' <summary>
    ''' Four-byte table tags as they appear when read big-endian into a UInt32.
    ''' </summary>
    Public Const TTTABLETAG_NAME As UInteger = &H6E616D65
    Public Const TTTABLETAG_HEAD As UInteger = &H68656164

    ''' <summary>
    ''' Four UInt32 fields make each entry 16 bytes, the step FindTableDirectory seeks back by.
    ''' </summary>
    Dim szTag As UInt32                 ' table name
    Dim uCheckSum As UInt32             ' Check sum
    Dim uOffset As UInt32               ' Offset from beginning of file
    Dim uLength As UInt32               ' Length of the table in bytes
End Structure

''' <summary>
''' TTF Name Table Header
''' </summary>
Public Structure TT_NAME_TABLE_HEADER
    ''' <summary>
    ''' The 6-byte header is followed directly by the records, which is where Randomize's second
    ''' pass seeks to.
    ''' </summary>
    Dim uFSelector As UInt16            ' format selector. Always 0
    Dim uNRCount As UInt16              ' Name Records count
    Dim uStorageOffset As UInt16        ' Offset for strings storage, from start of the table
End Structure


''' <summary>
''' TTF Name Record
''' </summary>
Public Structure TT_NAME_RECORD
    ''' <summary>
    ''' Each record is 12 bytes, the distance Randomize seeks back from refPosition to rewrite a
    ''' record.
    ''' </summary>
    Dim uPlatformID As UInt16           ' Platform ID
    Dim uEncodingID As UInt16           ' Encoding ID
    Dim uLanguageID As UInt16           ' Language ID
    Dim uNameID As UInt16               ' Name ID
    ''' <summary>
    ''' A byte count, not a character count, which is why it is compared with the encoded byte
    ''' length.
    ''' </summary>
    Dim uStringLength As UInt16         ' String length
    Dim uStringOffset As UInt16         ' String offset from start of storage area
End Structure
#End Region
