Imports System.Globalization
Imports System.IO
Imports System.Text
Imports SubsetFont
Imports Xunit

Public Class FontNameRandomizerTests
    ' The test font holds 'head' at 44 and 'name' at 56; the name table's strings begin at 134.
    Private Const NameOffset As Integer = 56
    Private Const Storage As Integer = 134

    ''' <summary>
    ''' Builds a font of two tables whose names are a Mac copyright "Café" with a byte above &amp;H7F,
    ''' the family "Test" (Mac and Windows, the latter shared by two records), "Test Bold" (ID 4) and
    ''' "Test-Bold" (ID 6). The UTF-16 records take the given platform and encoding.
    ''' </summary>
    Private Shared Function BuildFont(Optional ByVal platform As Integer = 3, Optional ByVal encodingID As Integer = 1) As Byte()
        Dim strings = {Encoding.Latin1.GetBytes("Café"), Encoding.ASCII.GetBytes("Test"), Encoding.BigEndianUnicode.GetBytes("Test"),
                       Encoding.BigEndianUnicode.GetBytes("Test Bold"), Encoding.BigEndianUnicode.GetBytes("Test-Bold")}
        ' Platform, encoding, language, name ID and the index of the string.
        Dim records As Integer()() = {
            New Integer() {1, 0, 0, 0, 0},
            New Integer() {1, 0, 0, 1, 1},
            New Integer() {platform, encodingID, &H409, 1, 2},
            New Integer() {platform, encodingID, &H407, 1, 2},
            New Integer() {platform, encodingID, &H409, 4, 3},
            New Integer() {platform, encodingID, &H409, 6, 4}}
        Dim name As New List(Of Byte)()
        Words(name, 0, records.Length, 6 + 12 * records.Length)
        Dim offsets = {0, 4, 8, 16, 34}
        For Each r In records
            Words(name, r(0), r(1), r(2), r(3), strings(r(4)).Length, offsets(r(4)))
        Next
        name.AddRange(strings.SelectMany(Function(s) s))

        Dim font As New List(Of Byte)()
        Words(font, 1, 0, 2, 32, 1, 0)
        Words(font, &H6865, &H6164, 0, 0, 0, 44, 0, 12)
        Words(font, &H6E61, &H6D65, 0, 0, 0, NameOffset, 0, name.Count)
        font.AddRange(New Byte(11) {})
        font.AddRange(name)
        font.AddRange(New Byte((4 - name.Count Mod 4) Mod 4 - 1) {})
        Return font.ToArray()
    End Function

    Private Shared Sub Words(ByVal list As List(Of Byte), ByVal ParamArray values As Integer())
        For Each v In values
            list.Add(CByte(v >> 8))
            list.Add(CByte(v And &HFF))
        Next
    End Sub

    Private Shared Function Sum(ByVal data As Byte(), ByVal start As Integer, ByVal count As Integer) As UInteger
        Dim total As ULong = 0
        For i = start To start + count - 1 Step 4
            total += (CULng(data(i)) << 24) + (CULng(data(i + 1)) << 16) + (CULng(data(i + 2)) << 8) + data(i + 3)
        Next
        Return CUInt(total And &HFFFFFFFFUL)
    End Function

    ' Windows Unicode, Windows Symbol and Unicode 2.0 names are all UTF-16 big-endian.
    <Theory, InlineData(3, 1), InlineData(3, 0), InlineData(0, 3)>
    Public Sub RandomizeReplacesNamesAndFixesChecksums(ByVal platform As Integer, ByVal encodingID As Integer)
        ' Mac strings are read in the culture's ANSI code page; the invariant culture gives 1252.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Dim font = BuildFont(platform, encodingID)
        Dim changes = FontNameRandomizer.Randomize(font)

        Dim change = Assert.Single(changes)
        Assert.Equal("Test", change.Key)
        Assert.Matches("^[a-zA-Z]{4}$", change.Value)
        ' The copyright keeps its bytes, so nothing is written over the Mac family after it.
        Assert.Equal(Encoding.Latin1.GetBytes("Café"), font.Skip(Storage).Take(4))
        Assert.Equal(change.Value, Encoding.ASCII.GetString(font, Storage + 4, 4))
        ' The UTF-16 family string is shared by two records and changed once.
        Assert.Equal(change.Value, Encoding.BigEndianUnicode.GetString(font, Storage + 8, 8))
        Assert.Equal(change.Value & " Bold", Encoding.BigEndianUnicode.GetString(font, Storage + 16, 18))
        Assert.NotEqual("Test-Bold", Encoding.BigEndianUnicode.GetString(font, Storage + 34, 18))
        ' The name table's directory checksum sits at 32.
        Assert.Equal(Sum(font, NameOffset, font.Length - NameOffset), Sum(font, 32, 4))
        Assert.Equal(&HB1B0AFBAUI, Sum(font, 0, font.Length))
    End Sub

    <Fact>
    Public Sub RandomizeRejectsBadHeaderAndCorruptFile()
        Dim font = BuildFont()
        font(1) = 2
        Assert.Equal("Not a valid truetype font file", Assert.Throws(Of InvalidDataException)(Sub() FontNameRandomizer.Randomize(font)).Message)

        font = BuildFont()
        ' The name table's offset, at 36, now lies past the end of the data.
        font(38) = &HFF
        Assert.Equal("The font file is corrupted", Assert.Throws(Of InvalidDataException)(Sub() FontNameRandomizer.Randomize(font)).Message)
    End Sub
End Class
