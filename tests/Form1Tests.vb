''' <summary>
''' Calls Form1's private routines in the order its click handlers call them. The temp names are
''' relative to the current folder, so each test runs in a folder of its own, and all tests stay
''' in this one class so that they run one after another.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Const Csv As String = "2003,Temp,Rain,Img,Snd" & vbLf & "1,C,Event,Image,Sound" & vbLf & _
        "10,air <1m> & shade,,," & vbLf & "0,12.5,*,a.jpg," & vbLf & "1,13,,,b.wav" & vbLf

    Const Existing As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & _
        "<BIX-pp xmlns=""http://schemas.example/BIX-pp/XMLSchema""><Version>2.0</Version>" & _
        "<Create>2004-05-06T00:00:00+09:00</Create><Update>2004-05-06T00:00:00+09:00</Update>" & _
        "<Producer><Name>Ann &amp; Bob</Name></Producer><Cultivation><Plant><Name>Rice</Name></Plant></Cultivation>" & _
        "<Start>2004-05-06</Start><RecordingDefinition><DataItem><Index>1</Index><Name>Old</Name>" & _
        "<Unit>mm</Unit></DataItem></RecordingDefinition><RecordSet><Record><Days>0</Days><Item>" & _
        "<Index>1</Index><Value>7</Value></Item></Record></RecordSet></BIX-pp>"

    ''' <summary>
    ''' Saved so that Dispose can make it current again before the test folder is deleted.
    ''' </summary>
    Private ReadOnly oldDir As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' A random name under the temp path gives each test its own folder, and xUnit builds a new
    ''' instance of this class for each test.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly form As Form1

    ''' <summary>
    ''' The folder is made current and the CSV is written before Form1 is built, so every relative
    ''' name used below resolves inside the test folder.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(dir)
        Directory.SetCurrentDirectory(dir)
        File.WriteAllText("in.csv", Csv)
        form = New Form1()
    End Sub

    ''' <summary>
    ''' Runs in reverse order of setup: the form is disposed, the old folder is made current, and
    ''' then the test folder is deleted with the output, temp and backup files in it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        Directory.SetCurrentDirectory(oldDir)
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' The arguments reach Invoke as one array, so ByRef parameters are written back into that
    ''' array; the persCSV test reads its count that way.
    ''' </summary>
    Private Function CallForm(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, args)
    End Function

    Private Function Field(ByVal name As String) As String
        Return GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    ' Button1 with an existing output file.
    Private Function Merge() As Integer
        ' makeRecord's result is handed to PerseXml as the start value; an empty start makes
        ' PerseXml export instead.
        Dim start As String = CallForm("makeRecord", "in.csv")
        ' PerseXml returns 0 when it can merge, 1 for a file marked Complete and 2 for Version
        ' 1.0, and out.xml is saved only on 0.
        Merge = CallForm("PerseXml", "out.xml", start)
        If Merge = 0 Then
            CallForm("saveXML", "out.xml")
        End If
    End Function

    <Fact>
    Public Sub CsvToNewBixpp()
        ' With no existing output, MakeXMLHeader takes PerseXml's place and builds a new header
        ' from the CSV's start.
        Dim start As String = CallForm("makeRecord", "in.csv")
        CallForm("MakeXMLHeader", start)
        CallForm("saveXML", "out.xml")

        Dim xml As String = File.ReadAllText("out.xml")
        Assert.StartsWith("<?xml version=""1.0"" encoding=""UTF-8""?>", xml)
        Assert.Contains("<BIX-pp xmlns=""http://schemas.example/BIX-pp/XMLSchema""", xml)
        Assert.Contains("<Version>2.0</Version>", xml)
        Assert.Contains("<PlantingType>unknown</PlantingType>", xml)
        Assert.Contains("<Start>2003-01-10</Start>", xml)
        Assert.Matches("<DataItem>\s*<Index>1</Index>\s*<Name>Temp</Name>\s*<Unit>C</Unit>\s*<Comment>air &lt;1m&gt; &amp; shade</Comment>", xml)
        Assert.Matches("<EventItem>\s*<Index>2</Index>[\s\S]*<ImageItem>\s*<Index>3</Index>[\s\S]*<SoundItem>\s*<Index>4</Index>", xml)
        ' Row 0 gives Items 1 to 3, the "*" cell giving an Item with no Value. Row 1 gives Items 1
        ' and 4. That makes the five Items counted below.
        Assert.Matches("<Days>0</Days>\s*<Item>\s*<Index>1</Index>\s*<Value>12.5</Value>\s*</Item>\s*<Item>\s*<Index>2</Index>\s*</Item>\s*<Item>\s*<Index>3</Index>\s*<Image><Link><URI>a.jpg</URI>", xml)
        Assert.Matches("<Days>1</Days>\s*<Item>\s*<Index>1</Index>\s*<Value>13</Value>\s*</Item>\s*<Item>\s*<Index>4</Index>\s*<Sound><Link><URI>b.wav</URI>", xml)
        ' Empty cells give no Item.
        Assert.Equal(5, Regex.Matches(xml, "<Item>").Count)
        ' A new file leaves no backup, because there was nothing to overwrite.
        Assert.False(File.Exists("_BIXpp.bak"))
    End Sub

    <Fact>
    Public Sub CsvMergedIntoExistingBixpp()
        File.WriteAllText("out.xml", Existing)

        Assert.Equal(0, Merge())

        Dim xml As String = File.ReadAllText("out.xml")
        Assert.Contains("<Create>2004-05-06T00:00:00+09:00</Create>", xml)
        Assert.Matches("<Producer>\s*<Name>Ann &amp; Bob</Name>", xml)
        Assert.Matches("<Cultivation>\s*<Plant><Name>Rice</Name>", xml)
        ' Start keeps the existing 2004-05-06 and does not take the CSV's 2003-01-10.
        Assert.Contains("2004-05-06</Start>", xml)
        Assert.Contains("<Name>Temp</Name>", xml)
        Assert.Contains("<Value>12.5</Value>", xml)
        ' The old DataItem and its record are replaced, so "Old" disappears.
        Assert.DoesNotContain("Old", xml)
        ' The backup holds the exact text the file had before the merge.
        Assert.Equal(Existing, File.ReadAllText("_BIXpp.bak"))
    End Sub

    <Fact>
    Public Sub MergedStartIsExportedAsTheFirstCells()
        File.WriteAllText("out.xml", Existing)
        ' Merging twice reads the first merge's output back in, so the kept Start must survive a
        ' round trip.
        Merge()
        Merge()

        Assert.Contains("<Start>2004-05-06</Start>", File.ReadAllText("out.xml"))
        ' An empty start turns PerseXml into an export, which writes quoted CSV lines to the file
        ' named by tempfln.
        CallForm("PerseXml", "out.xml", "")
        Dim rows() As String = File.ReadAllLines(Field("tempfln"))
        Assert.StartsWith("""2004"",", rows(0))
        Assert.StartsWith("""05"",", rows(1))
        Assert.StartsWith("""06"",", rows(2))
    End Sub

    <Fact>
    Public Sub RefusesProtectedOrOtherVersionFilesAndShortCsv()
        ' The files below refuse to merge, and each one gets its own return code.
        File.WriteAllText("out.xml", Existing.Replace("</Update>", "</Update><Complete>true</Complete>"))
        Assert.Equal(1, Merge())

        File.WriteAllText("out.xml", Existing.Replace(">2.0<", ">1.0<"))
        Assert.Equal(2, Merge())

        File.WriteAllText("short.csv", "2003,Temp" & vbLf & "1,C" & vbLf)
        ' A CSV with only two rows is too short to hold the year, month and day, so "1" comes back
        ' instead of a start.
        Assert.Equal("1", CallForm("makeRecord", "short.csv"))
    End Sub

    <Fact>
    Public Sub BixppToCsv()
        CallForm("MakeXMLHeader", CallForm("makeRecord", "in.csv"))
        CallForm("saveXML", "out.xml")

        Assert.Equal(0, CallForm("PerseXml", "out.xml", ""))

        ' Every cell is quoted. The month comes back as "01" where the CSV had "1". The entities
        ' in the comment are decoded, and empty cells come back as "".
        Assert.Equal(New String() {
            """2003"",""Temp"",""Rain"",""Img"",""Snd""",
            """01"",""C"",""Event"",""Image"",""Sound""",
            """10"",""air <1m> & shade"","""","""",""""",
            """0"",""12.5"",""*"",""a.jpg"",""""",
            """1"",""13"","""","""",""b.wav"""}, File.ReadAllLines(Field("tempfln")))
    End Sub

    <Fact>
    Public Sub ClosingRemovesTempFilesAndKeepsBackup()
        File.WriteAllText("out.xml", Existing)
        Merge()
        ' A merge leaves both temp files in place, so the close below has something to remove.
        Assert.True(File.Exists(Field("tempfln")) And File.Exists(Field("temp2fln")))

        ' The form is shown before Close so that closing acts on a live window.
        form.Show()
        form.Close()

        Assert.False(File.Exists(Field("tempfln")))
        Assert.False(File.Exists(Field("temp2fln")))
        Assert.True(File.Exists("_BIXpp.bak"))
    End Sub

    <Fact>
    Public Sub PersCsvSplitsOutsideQuotesAndKeepsEmptyFields()
        ' The line has a leading blank, a quoted "1,5", an empty field, and a trailing comma. The
        ' zero is the ByRef count.
        Dim args() As Object = {" ""1,5"" ,,x,", 0}
        Dim fields() As String = CallForm("persCSV", args)

        ' persCSV writes 3 into the count for this line, although four fields are checked below.
        Assert.Equal(3, args(1))
        Assert.Equal(New String() {"1,5", "", "x", ""}, fields.Take(4))
    End Sub
End Class
