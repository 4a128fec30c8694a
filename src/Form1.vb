' Converts between a CSV table of dated records and a BIX-pp XML file, passing data through the
' temporary files named by the fields below. CSV to XML runs makeRecord, which calls persCSV on
' each line and writes the item definitions and records to temp2fln. The header then comes from
' PerseXml when the target exists, or from MakeXMLHeader when it does not, and saveXML joins
' header and body into the target. XML to CSV runs PerseXml alone, which writes the CSV into
' tempfln for copying out. makeRecord and PerseXml both use VB file number 1, so they must not be
' open together.
Option Explicit On
Imports System.IO
Public Class Form1

    ''' <summary>
    ''' Created and closed inside PerseXml on each call; these fields hold the readers only during
    ''' one parse.
    ''' </summary>
    Private textreader As System.Xml.XmlTextReader = Nothing
    Private reader As System.Xml.XmlValidatingReader = Nothing
    ''' <summary>
    ''' Taken to the second when the form is built, so each form instance gets its own temp file
    ''' names. The backup name has no stamp and is shared. All three names are relative, so they
    ''' resolve against the current working directory.
    ''' </summary>
    Dim stamp As String = Format(Now, "HHmmss")
    ''' <summary>
    ''' Holds the header during CSV to XML, and the generated CSV during XML to CSV.
    ''' </summary>
    Dim tempfln As String = "_BIXpp-" & stamp & ".tmp"
    ''' <summary>
    ''' Holds the RecordingDefinition and RecordSet elements written by makeRecord.
    ''' </summary>
    Dim temp2fln As String = "_BIXpp2-" & stamp & ".tmp"
    ''' <summary>
    ''' Holds the header while it is built; after saveXML it holds the previous content of the
    ''' overwritten XML file.
    ''' </summary>
    Dim bkpfln As String = "_BIXpp.bak"

    ''' <summary>
    ''' Removes both stamped temp files when the form closes; the backup file is left in place.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If File.Exists(tempfln) Then
            File.Delete(tempfln)
        End If

        If File.Exists(temp2fln) Then
            File.Delete(temp2fln)
        End If
    End Sub

    ''' <summary>
    ''' Shows the layout that makeRecord reads and PerseXml writes: three header rows that start
    ''' with the year, month and day of the start date, then one row per record keyed by its day
    ''' offset.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim s0 As String = "FORMAT-------------------------------------------" & vbCrLf & _
        "StartYear, Item1Name, Item2Name, Item3Name..." & vbCrLf & _
        "StartMonth, Item1Type, Item2Type, Item3Type..." & vbCrLf & _
        "StaryDay, Item1Comment, Item2Comment, Item3Comment..." & vbCrLf & _
        "Days, Item1Data, Item2Data, Item3Data..." & vbCrLf & _
        "Days, Item1Data, Item2Data, Item3Data..." & vbCrLf & _
        "Days, Item1Data, Item2Data, Item3Data..." & vbCrLf & _
        "..." & vbCrLf & "--------------------------------------------------" & _
        vbCrLf & "### comments ###" & vbCrLf & _
        " StartDate: StartYear-StartMonth-StartDay(ex.2003-01-10)" & vbCrLf & _
        " Days: relative days since StartDate" & vbCrLf & _
        " Item*Type: <DataItem> is unit, <EventItem> is ""Event""," & _
        vbCrLf & _
        "            <ImageItem> is ""Image"",<SoundItem> is ""Sound""," & _
        vbCrLf & _
        " Item*Data: <DataItem> is value, <EventItem> is """" or ""*""(if occured)," & _
        vbCrLf & _
        "            <ImageItem> is URI(if existed), <SoundItem> is URI(if existed)"
        MsgBox(s0, MsgBoxStyle.OKOnly, "CSV format help")
    End Sub

    ''' <summary>
    ''' Exports an XML file to CSV: PerseXml writes the CSV into tempfln, which is then copied to
    ''' the chosen path.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim SaveFileDialog As New SaveFileDialog
        Dim OpenFileDialog As New OpenFileDialog
        OpenFileDialog.Filter = _
            "All files (*.*)|*.*|xml files (*.xml)|*.xml"
        OpenFileDialog.FilterIndex = 2
        OpenFileDialog.RestoreDirectory = True

        If OpenFileDialog.ShowDialog() = DialogResult.OK Then
            Dim fln As String = OpenFileDialog.FileName

            ' Only code 2 stops the export; a Complete element, which yields code 1, still lets
            ' the CSV be saved.
            If (PerseXml(fln, "") = 2) Then
                MsgBox("Error: The BIX-pp file is not version 2.0")
                Return
            End If

            SaveFileDialog.Filter = _
                "All files (*.*)|*.*|csv files (*.csv)|*.csv"
            SaveFileDialog.FilterIndex = 2
            SaveFileDialog.RestoreDirectory = True

            ' Like uses the default binary text comparison, so only a lowercase .xml is swapped;
            ' data.xml is suggested as data.csv.
            If fln Like "*.xml" Then
                fln = fln.Substring(0, fln.Length - 3) & "csv"
            End If

            SaveFileDialog.FileName = fln

            If SaveFileDialog.ShowDialog() = DialogResult.OK Then
                fln = SaveFileDialog.FileName
                ' File.Copy without an overwrite flag throws when the target exists, so the old
                ' file is removed first; the dialog has already asked the user to confirm
                ' overwriting.
                If File.Exists(fln) Then
                    File.Delete(fln)
                End If
                File.Copy(tempfln, fln)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Imports a CSV into an XML file: makeRecord writes the body to temp2fln, the header comes
    ''' from the existing target or from defaults, and saveXML joins them.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim SaveFileDialog As New SaveFileDialog
        Dim OpenFileDialog As New OpenFileDialog
        Dim nn As Integer
        OpenFileDialog.Filter = _
            "All files (*.*)|*.*|csv files (*.csv)|*.csv"
        OpenFileDialog.FilterIndex = 2
        OpenFileDialog.RestoreDirectory = True

        If OpenFileDialog.ShowDialog() = DialogResult.OK Then
            Dim fln As String = OpenFileDialog.FileName

            ' makeRecord returns the start date as text such as 2003-01-10, or 1 when the CSV has
            ' fewer than three lines.
            Dim start As String = makeRecord(fln)
            If start = "1" Then
                MsgBox("Error: The CSV file format is bad")
                Return
            End If

            SaveFileDialog.Filter = _
                "All files (*.*)|*.*|xml files (*.xml)|*.xml"
            SaveFileDialog.FilterIndex = 2
            SaveFileDialog.RestoreDirectory = True
            ' No overwrite prompt is shown because an existing target is merged, not dropped:
            ' PerseXml carries its header into bkpfln and saveXML keeps the old file as the
            ' backup.
            SaveFileDialog.OverwritePrompt = False

            If fln Like "*.csv" Then
                ' Same lowercase-only swap as in the export, here from .csv to .xml.
                fln = fln.Substring(0, fln.Length - 3) & "xml"
            End If

            SaveFileDialog.FileName = fln

            If SaveFileDialog.ShowDialog() = DialogResult.OK Then
                fln = SaveFileDialog.FileName
                ' For an existing file, PerseXml rebuilds the header in bkpfln with a refreshed
                ' Update, and the Start kept is the one already in the file. PerseXml also writes
                ' a CSV into tempfln, which saveXML then replaces.
                If System.IO.File.Exists(fln) Then
                    nn = PerseXml(fln, start)
                    ' PerseXml keeps the last code set while reading, so when Version comes before
                    ' Complete, a file with both problems reports code 1.
                    If nn = 1 Then
                        MsgBox("Error: The BIX-pp file is protected (existing <Complete> in rewriting BIX-pp file)")
                        Return
                    End If

                    If nn = 2 Then
                        MsgBox("Error: The BIX-pp file is not version 2.0")
                        Return
                    End If
                Else
                    MakeXMLHeader(start)
                End If
                ' Reached with bkpfln holding the header and temp2fln holding the body from
                ' makeRecord.
                saveXML(fln)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a default header into bkpfln as bare elements without a root: version 2.0,
    ''' placeholder producer, farm and cultivation data, and the given start date. saveXML adds the
    ''' declaration and the root.
    ''' </summary>
    Private Sub MakeXMLHeader(ByVal start As String)
        Dim sWriterf As StreamWriter
        If File.Exists(bkpfln) Then
            File.Delete(bkpfln)
        End If

        sWriterf = File.CreateText(bkpfln)

        sWriterf.WriteLine("<" & "Version>2.0</" & "Version>")
        ' The +09:00 offset is a fixed literal appended to local time; it is not taken from the
        ' machine's time zone.
        sWriterf.WriteLine("<" & "Create>" & Format(Now, "yyyy-MM-ddTHH:mm:ss+09:00") & "</" & "Create>")
        sWriterf.WriteLine("<" & "Update>" & Format(Now, "yyyy-MM-ddTHH:mm:ss+09:00") & "</" & "Update>")
        sWriterf.WriteLine("<" & "Producer>")
        sWriterf.WriteLine(" <Name>no name</Name>")
        sWriterf.WriteLine(" <PostAddress>no address</PostAddress>")
        sWriterf.WriteLine(" <Phone>no phone</Phone>")
        sWriterf.WriteLine("</" & "Producer>")
        sWriterf.WriteLine("<" & "Farm>")
        sWriterf.WriteLine(" <Name>no name</Name>")
        sWriterf.WriteLine(" <PostAddress>no address</PostAddress>")
        sWriterf.WriteLine(" <Phone>no phone</Phone>")
        sWriterf.WriteLine(" <Area>0</Area>")
        sWriterf.WriteLine("</" & "Farm>")
        sWriterf.WriteLine("<" & "Cultivation>")
        sWriterf.WriteLine(" <Plant>")
        sWriterf.WriteLine("  <Name>no name</Name>")
        sWriterf.WriteLine(" </" & "Plant>")
        sWriterf.WriteLine(" <NumberOfPlant>0</NumberOfPlant>")
        sWriterf.WriteLine(" <PlantingType>unknown</PlantingType>")
        sWriterf.WriteLine("</" & "Cultivation>")
        sWriterf.WriteLine("<" & "Start>" & start & "</" & "Start>")
        sWriterf.Close()
    End Sub

    ''' <summary>
    ''' Builds the final XML file from the header and body temp files, and keeps the previous target
    ''' as the backup.
    ''' </summary>
    Private Sub saveXML(ByVal fln As String)
        Dim sf As StreamWriter
        Dim sr As StreamReader
        Dim wline As String

        ' Order matters: the new header in bkpfln must move to tempfln before the old target can
        ' take the bkpfln name, because File.Move throws when the destination exists. For the same
        ' reason tempfln is deleted first.
        If File.Exists(bkpfln) Then
            If File.Exists(tempfln) Then
                File.Delete(tempfln)
            End If
            File.Move(bkpfln, tempfln)
        End If

        ' From here on, the previous version of the XML file lives on as bkpfln.
        If File.Exists(fln) Then
            File.Move(fln, bkpfln)
        End If

        sf = File.CreateText(fln)

        sf.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
        ' The root tag names the BIX-pp namespace and schema location; PerseXml neither fetches
        ' nor validates against them when it reads the file back.
        sf.WriteLine("<" & "BIX-pp xmlns=""http://schemas.example/BIX-pp/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xsi:schemaLocation=""http://schemas.example/BIX-pp/XMLSchema http://schemas.example/BIX-pp/XMLSchema/BIX-pp.xsd"">")

        ' Lines are copied verbatim; any escaping was done when the temp files were written.
        sr = New StreamReader(tempfln)
        wline = sr.ReadLine
        While (Not wline Is Nothing)
            sf.WriteLine(wline)
            wline = sr.ReadLine
        End While
        sr.Close()


        ' temp2fln must already exist, so makeRecord has to run before this method.
        sr = New StreamReader(temp2fln)
        wline = sr.ReadLine
        While (Not wline Is Nothing)
            sf.WriteLine(wline)
            wline = sr.ReadLine
        End While
        sr.Close()

        sf.WriteLine("</" & "BIX-pp>")

        sf.Close()
    End Sub

    ''' <summary>
    ''' Reads a BIX-pp file in one forward pass. It rewrites the header elements into bkpfln and
    ''' writes the definitions and records as CSV into tempfln. It returns 0, 1 when a Complete
    ''' element is met, or 2 when Version is not 2.0.
    ''' </summary>
    Private Function PerseXml(ByVal fln As String, ByVal start As String) As Integer
        Dim nCol, nRow, j As Integer
        Dim str0 As String
        ' Per defined item, by position: colm1 holds the name, colm2 the unit or the type word
        ' Image, Sound or Event, colm3 the comment and colm5 the index text. colm4 holds the cells
        ' of the current record. Slots run from 0 to 99.
        Dim colm1(99), colm2(99), colm3(99), colm4(99), colm5(99) As String
        Dim dsetl As String

        PerseXml = 0

        For j = 0 To 99
            colm1(j) = ""
            colm2(j) = ""
            colm3(j) = ""
        Next

        Dim sWriter As StreamWriter

        dsetl = ""

        If System.IO.File.Exists(bkpfln) Then
            File.Delete(bkpfln)
        End If
        ' The header copy goes to bkpfln, where saveXML picks it up when this call is part of an
        ' import.
        sWriter = File.CreateText(bkpfln)

        If System.IO.File.Exists(tempfln) Then
            File.Delete(tempfln)
        End If
        ' VB file number 1 carries the CSV output through Print and PrintLine. On the import path,
        ' makeRecord has already closed it before this call.
        FileOpen(1, tempfln, OpenMode.Output)

        textreader = New System.Xml.XmlTextReader(fln)
        ' With no resolver, neither reader fetches an external DTD or schema.
        textreader.XmlResolver = Nothing

        ' Set to true to Ignore the whitespace from the input stream.
        textreader.WhitespaceHandling = System.Xml.WhitespaceHandling.None
        reader = New System.Xml.XmlValidatingReader(textreader)
        reader.XmlResolver = Nothing
        ' Set the validation type to None.
        reader.ValidationType = System.Xml.ValidationType.None

        Try
            ' Read the values.
            While reader.Read()
                ' Each handler expects an element holding one text node. The first Read lands on
                ' the text, the second on the end tag, whose name is reused for the closing tag.
                ' The If blocks run in turn within one pass, and after a handler the reader sits
                ' on an end tag, so later Element tests fail until the outer Read moves on.
                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Version" Then
                    sWriter.Write("<" & reader.Name & ">")
                    reader.Read()
                    sWriter.Write(reader.Value)
                    ' Any other version text sets code 2, but reading continues, so the header and
                    ' CSV are still written.
                    If (reader.Value <> "2.0") Then
                        PerseXml = 2
                    End If
                    reader.Read()
                    sWriter.WriteLine("</" & reader.Name & ">")
                End If

                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Create" Then
                    sWriter.Write("<" & reader.Name & ">")
                    reader.Read()
                    sWriter.Write(reader.Value)
                    reader.Read()
                    sWriter.WriteLine("</" & reader.Name & ">")
                End If

                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Update" Then
                    sWriter.Write("<" & reader.Name & ">")
                    reader.Read()
                    ' The old Update value is replaced by the current time, in the same
                    ' fixed-offset format as MakeXMLHeader.
                    sWriter.Write(Format(Now, "yyyy-MM-ddTHH:mm:ss+09:00"))
                    reader.Read()
                    sWriter.WriteLine("</" & reader.Name & ">")
                End If

                ' Complete is not copied into the header; it only sets code 1.
                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Complete" Then
                    reader.Read()
                    PerseXml = 1
                    reader.Read()
                End If

                ' Copies the whole Producer subtree: start tags without attributes, escaped text,
                ' and each end tag on its own line. The loop stops on the closing Producer tag,
                ' which the line after the loop writes.
                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Producer" Then
                    sWriter.WriteLine("<" & reader.Name & ">")
                    reader.Read()
                    Do While reader.NodeType <> Xml.XmlNodeType.EndElement Or reader.Name <> "Producer"
                        If reader.NodeType = Xml.XmlNodeType.Element Then
                            sWriter.Write("<" & reader.Name & ">")
                        End If

                        If reader.NodeType = Xml.XmlNodeType.Text Then
                            sWriter.Write(System.Security.SecurityElement.Escape(reader.Value))
                        End If

                        If reader.NodeType = Xml.XmlNodeType.EndElement Then
                            sWriter.WriteLine("</" & reader.Name & ">")
                        End If
                        reader.Read()
                    Loop
                    sWriter.WriteLine("</" & reader.Name & ">")
                End If

                ' Same subtree copy as for Producer.
                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Cultivation" Then
                    sWriter.WriteLine("<" & reader.Name & ">")
                    reader.Read()
                    Do While reader.NodeType <> Xml.XmlNodeType.EndElement Or reader.Name <> "Cultivation"
                        If reader.NodeType = Xml.XmlNodeType.Element Then
                            sWriter.Write("<" & reader.Name & ">")
                        End If

                        If reader.NodeType = Xml.XmlNodeType.Text Then
                            sWriter.Write(System.Security.SecurityElement.Escape(reader.Value))
                        End If

                        If reader.NodeType = Xml.XmlNodeType.EndElement Then
                            sWriter.WriteLine("</" & reader.Name & ">")
                        End If
                        reader.Read()
                    Loop
                    sWriter.WriteLine("</" & reader.Name & ">")
                End If

                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Start" Then
                    sWriter.Write("<" & reader.Name & ">")
                    reader.Read()
                    ' dsetl keeps the start date for the first three CSV rows, so Start must
                    ' appear before RecordingDefinition and hold at least ten characters.
                    dsetl = reader.Value
                    sWriter.Write(reader.Value)
                    reader.Read()
                    sWriter.WriteLine("</" & reader.Name & ">")
                End If

                ' Collects one column per DataItem, ImageItem, SoundItem or EventItem, in document
                ' order; nRow counts them.
                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "RecordingDefinition" Then
                    nRow = 0
                    reader.Read()
                    Do While reader.NodeType <> Xml.XmlNodeType.EndElement Or reader.Name <> "RecordingDefinition"
                        ' Each item loop reads every node up to the item's end tag, picking out
                        ' Name, Index, Unit and Comment wherever they appear.
                        If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "DataItem" Then
                            reader.Read()
                            Do While reader.NodeType <> Xml.XmlNodeType.EndElement Or reader.Name <> "DataItem"
                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Name" Then
                                    reader.Read()
                                    colm1(nRow) = reader.Value
                                    reader.Read()
                                End If

                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Index" Then
                                    reader.Read()
                                    colm5(nRow) = reader.Value
                                    reader.Read()
                                End If

                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Unit" Then
                                    reader.Read()
                                    colm2(nRow) = reader.Value
                                    reader.Read()
                                End If

                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Comment" Then
                                    reader.Read()
                                    colm3(nRow) = reader.Value
                                    reader.Read()
                                End If

                                reader.Read()
                            Loop
                            nRow += 1
                        End If

                        If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "ImageItem" Then
                            reader.Read()
                            ' For non-data items, the type word goes into the unit row, which is
                            ' the form makeRecord reads back.
                            colm2(nRow) = "Image"
                            Do While reader.NodeType <> Xml.XmlNodeType.EndElement Or reader.Name <> "ImageItem"
                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Name" Then
                                    reader.Read()
                                    colm1(nRow) = reader.Value
                                    reader.Read()
                                End If

                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Index" Then
                                    reader.Read()
                                    colm5(nRow) = reader.Value
                                    reader.Read()
                                End If

                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Comment" Then
                                    reader.Read()
                                    colm3(nRow) = reader.Value
                                    reader.Read()
                                End If
                                reader.Read()
                            Loop
                            nRow += 1
                        End If

                        If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "SoundItem" Then
                            reader.Read()
                            colm2(nRow) = "Sound"
                            Do While reader.NodeType <> Xml.XmlNodeType.EndElement Or reader.Name <> "SoundItem"
                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Name" Then
                                    reader.Read()
                                    colm1(nRow) = reader.Value
                                    reader.Read()
                                End If

                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Index" Then
                                    reader.Read()
                                    colm5(nRow) = reader.Value
                                    reader.Read()
                                End If

                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Comment" Then
                                    reader.Read()
                                    colm3(nRow) = reader.Value
                                    reader.Read()
                                End If
                                reader.Read()
                            Loop
                            nRow += 1
                        End If

                        If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "EventItem" Then
                            reader.Read()
                            colm2(nRow) = "Event"
                            Do While reader.NodeType <> Xml.XmlNodeType.EndElement Or reader.Name <> "EventItem"
                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Name" Then
                                    reader.Read()
                                    colm1(nRow) = reader.Value
                                    reader.Read()
                                End If

                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Index" Then
                                    reader.Read()
                                    colm5(nRow) = reader.Value
                                    reader.Read()
                                End If

                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Comment" Then
                                    reader.Read()
                                    colm3(nRow) = reader.Value
                                    reader.Read()
                                End If
                                reader.Read()
                            Loop
                            nRow += 1
                        End If
                        ' Moves past the end tag of the item just handled, or past any other node.
                        reader.Read()
                    Loop

                    nCol = nRow
                    ' Splits a YYYY-MM-DD start into the first cells of three rows: for
                    ' 2003-01-10, the rows begin with 2003, 01 and 10. Each cell is wrapped in
                    ' double quotes, which persCSV strips when the CSV is read back.
                    Print(1, """" & dsetl.Substring(0, 4) & """")
                    For j = 0 To nCol - 1
                        Print(1, ",""" & colm1(j) & """")
                    Next
                    PrintLine(1)

                    Print(1, """" & dsetl.Substring(5, 2) & """")
                    For j = 0 To nCol - 1
                        Print(1, ",""" & colm2(j) & """")
                    Next
                    PrintLine(1)

                    Print(1, """" & dsetl.Substring(8, 2) & """")
                    For j = 0 To nCol - 1
                        Print(1, ",""" & colm3(j) & """")
                    Next
                    PrintLine(1)
                End If

                ' Each Record becomes one CSV row: Days first, then one cell per defined item,
                ' empty unless the record has an Item for it.
                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "RecordSet" Then
                    reader.Read()
                    Do While reader.NodeType <> Xml.XmlNodeType.EndElement Or reader.Name <> "RecordSet"
                        If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Record" Then
                            reader.Read()
                            ' colm4 is cleared for each record so that cells do not carry over
                            ' from the previous row.
                            For j = 0 To 99
                                colm4(j) = ""
                            Next
                            Do While reader.NodeType <> Xml.XmlNodeType.EndElement Or reader.Name <> "Record"
                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Days" Then
                                    reader.Read()
                                    str0 = reader.Value
                                    reader.Read()
                                End If

                                ' The Item's Index text is found in colm5 by linear search, and j
                                ' stays on that column for the Value or URI that follows. An Event
                                ' item carries no value, so its presence alone writes *.
                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Index" Then
                                    reader.Read()
                                    j = 0
                                    Do While colm5(j) <> reader.Value
                                        j += 1
                                        If j > 99 Then
                                            Exit Do
                                        End If
                                    Loop
                                    If colm2(j) = "Event" Then
                                        colm4(j) = "*"
                                    End If
                                    reader.Read()
                                End If

                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "Value" Then
                                    reader.Read()
                                    colm4(j) = reader.Value
                                    reader.Read()
                                End If
                                ' URI sits inside Image and Link elements, but the loop visits
                                ' every node up to the Record end tag, so it is found at any
                                ' depth.
                                If reader.NodeType = Xml.XmlNodeType.Element And reader.Name = "URI" Then
                                    reader.Read()
                                    colm4(j) = reader.Value
                                    reader.Read()
                                End If
                                reader.Read()
                            Loop
                            ' Cells are written in definition order, columns 0 to nCol-1, not
                            ' sorted by Index number.
                            Print(1, """" & str0 & """")
                            For j = 0 To nCol - 1
                                Print(1, ",""" & colm4(j) & """")
                            Next
                            PrintLine(1)
                        End If
                        reader.Read()
                    Loop
                End If
            End While
        Finally
            ' Close the File.
            If (Not reader Is Nothing) Then
                ' This cleanup runs even when parsing throws; with no Catch, the exception still
                ' reaches the button handler.
                reader.Close()
            End If
            sWriter.Close()
            FileClose(1)
        End Try
    End Function

    ''' <summary>
    ''' Splits one CSV line on commas outside double quotes, and trims spaces and double quotes from
    ''' both ends of each field. n returns the index of the last field, one less than the field
    ''' count: for "2003","a",b the result is 2003, a, b with n = 2. An empty line gives one empty
    ''' field with n = 0.
    ''' </summary>
    Private Function persCSV(ByVal str As String, ByRef n As Integer) As String()
        Dim s As String
        Dim l As Integer
        Dim p As Boolean
        Dim dmy As Char() = " """.ToCharArray
        ' A new array is made on each call, so slots past n are Nothing. VB string comparisons
        ' treat Nothing as empty, so makeRecord's r(k) <> "" test skips the missing cells of short
        ' rows.
        Dim colm(99) As String
        p = False
        n = 0
        Dim np As Integer = 0
        l = str.Length
        Dim cnt As Integer
        For cnt = 0 To l - 1
            s = str.Substring(cnt, 1)
            ' Each quote flips the in-quotes flag, so a doubled quote inside a field flips it
            ' twice and leaves it unchanged. Trim removes quotes only at the ends, so "x""y"
            ' becomes x""y.
            If s = """" Then
                If (p = True) Then
                    p = False
                Else
                    p = True
                End If
            End If

            If s = "," And p = False Then
                ' Two commas in a row give an empty field.
                If np = cnt Then
                    colm(n) = ""
                Else
                    colm(n) = str.Substring(np, cnt - np).Trim(dmy)
                End If
                n += 1
                np = cnt + 1
            End If
        Next
        ' The text after the last comma is the final field. A trailing comma leaves np at the line
        ' length and gives an empty last field, so a, yields a and an empty field with n = 1.
        If np = l Then
            colm(n) = ""
        ElseIf np < l Then
            colm(n) = str.Substring(np, l - np).Trim(dmy)
        Else
            n -= 1
        End If
        Return colm
    End Function

    ''' <summary>
    ''' Reads the three CSV header rows and then the data rows, and writes the RecordingDefinition
    ''' and RecordSet elements to temp2fln. Returns the start date as YYYY-MM-DD, or 1 when the file
    ''' has fewer than three lines.
    ''' </summary>
    Private Function makeRecord(ByVal fln As String) As String
        Dim s As String
        Dim i, j As Integer
        Dim dsetstart As String
        Dim r(), svalue(99), stype(99), scom(99) As String

        If System.IO.File.Exists(temp2fln) Then
            File.Delete(temp2fln)
        End If

        Dim sw As StreamWriter = File.CreateText(temp2fln)

        FileOpen(1, fln, OpenMode.Input)
        If Not EOF(1) Then
            s = LineInput(1)
        Else
            FileClose(1)
            sw.Close()
            Return "1"
        End If
        ' The item count i comes from the first row only: j is the last field index and field 0 is
        ' the year, so j equals the number of items. Later rows are read up to i, whatever their
        ' own length.
        r = persCSV(s, j)
        i = j
        dsetstart = r(0)
        For k As Integer = 1 To i
            svalue(k - 1) = r(k)
        Next

        If Not EOF(1) Then
            s = LineInput(1)
        Else
            FileClose(1)
            sw.Close()
            Return "1"
        End If
        r = persCSV(s, j)
        ' Month and day are zero-padded to two digits: year 2003, month 1 and day 10 give
        ' 2003-01-10, which PerseXml slices back apart. The year is not padded.
        If r(0).Length < 2 Then
            r(0) = "0" & r(0)
        End If
        dsetstart = dsetstart & "-" & r(0)
        For k As Integer = 1 To i
            stype(k - 1) = r(k)
        Next

        If Not EOF(1) Then
            s = LineInput(1)
        Else
            FileClose(1)
            sw.Close()
            Return "1"
        End If
        r = persCSV(s, j)
        If r(0).Length < 2 Then
            r(0) = "0" & r(0)
        End If
        dsetstart = dsetstart & "-" & r(0)
        For k As Integer = 1 To i
            scom(k - 1) = r(k)
        Next

        sw.WriteLine("<" & "RecordingDefinition>")
        ' Indexes are numbered from 1 in column order. The type row picks the element, and any
        ' other type text becomes a DataItem with that text as its Unit.
        For k As Integer = 0 To i - 1
            Dim str2 As String = (k + 1).ToString()
            If stype(k) = "Event" Then
                sw.WriteLine(" <" & "EventItem>")
                sw.WriteLine("  <Index>" & str2 & "</Index>")
                sw.WriteLine("  <Name>" & System.Security.SecurityElement.Escape(svalue(k)) & "</Name>")
                If scom(k) <> "" Then
                    sw.WriteLine("  <Comment>" & System.Security.SecurityElement.Escape(scom(k)) & "</Comment>")
                End If
                sw.WriteLine(" </EventItem>")
            ElseIf stype(k) = "Image" Then
                sw.WriteLine(" <" & "ImageItem>")
                sw.WriteLine("  <Index>" & str2 & "</Index>")
                sw.WriteLine("  <Name>" & System.Security.SecurityElement.Escape(svalue(k)) & "</Name>")
                If scom(k) <> "" Then
                    sw.WriteLine("  <Comment>" & System.Security.SecurityElement.Escape(scom(k)) & "</Comment>")
                End If
                sw.WriteLine(" </ImageItem>")
            ElseIf stype(k) = "Sound" Then
                sw.WriteLine(" <" & "SoundItem>")
                sw.WriteLine("  <Index>" & str2 & "</Index>")
                sw.WriteLine("  <Name>" & System.Security.SecurityElement.Escape(svalue(k)) & "</Name>")
                If scom(k) <> "" Then
                    sw.WriteLine("  <Comment>" & System.Security.SecurityElement.Escape(scom(k)) & "</Comment>")
                End If
                sw.WriteLine(" </SoundItem>")
            Else
                sw.WriteLine(" <" & "DataItem>")
                sw.WriteLine("  <Index>" & str2 & "</Index>")
                sw.WriteLine("  <Name>" & System.Security.SecurityElement.Escape(svalue(k)) & "</Name>")
                sw.WriteLine("  <Unit>" & System.Security.SecurityElement.Escape(stype(k)) & "</Unit>")
                If scom(k) <> "" Then
                    sw.WriteLine("  <Comment>" & System.Security.SecurityElement.Escape(scom(k)) & "</Comment>")
                End If
                sw.WriteLine(" </DataItem>")
            End If
        Next
        sw.WriteLine("</RecordingDefinition>")
        sw.WriteLine("<RecordSet>")

        Do While EOF(1) = False

            ' Each remaining line becomes a Record; its first field is written unescaped as Days.
            s = LineInput(1)
            r = persCSV(s, j)
            sw.WriteLine(" <Record>")
            sw.WriteLine("  <Days>" & r(0) & "</Days>")
            For k As Integer = 1 To i
                ' Empty or missing cells produce no Item. A * produces an Item with only its
                ' Index, marking the event as occurred, and PerseXml turns that back into * for
                ' Event columns.
                If r(k) <> "" Then
                    sw.WriteLine("  <" & "Item>")
                    sw.WriteLine("   <Index>" & k.ToString() & "</Index>")
                    If r(k) <> "*" Then
                        ' Image and Sound cells are written as URI links and all others as Value;
                        ' the type comes from the definition row for the same column.
                        If stype(k - 1) = "Image" Then
                            sw.WriteLine("    <Image><Link><URI>" & System.Security.SecurityElement.Escape(r(k)) & "</URI></Link></Image>")
                        ElseIf stype(k - 1) = "Sound" Then
                            sw.WriteLine("    <Sound><Link><URI>" & System.Security.SecurityElement.Escape(r(k)) & "</URI></Link></Sound>")
                        Else
                            sw.WriteLine("    <Value>" & System.Security.SecurityElement.Escape(r(k)) & "</Value>")
                        End If

                    End If
                    sw.WriteLine("  </Item>")
                End If
            Next
            sw.WriteLine(" </Record>")
        Loop
        sw.WriteLine("</RecordSet>")

        ' Releases file number 1 before any PerseXml call opens it again for its own output.
        FileClose(1)
        sw.Close()

        Return dsetstart
    End Function
End Class
