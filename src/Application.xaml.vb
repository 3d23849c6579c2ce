' Runs as a command-line converter when a file path is given as the first argument. It reads that
' text file and treats lines containing "K" as header lines and the rest as measurement lines. It
' then writes a converted copy under the same name into a VALVIVIA_PBMS subfolder beside the
' source. Each measurement value is reduced by the Y value of the K2101 line at the same field
' position, and those K2101 header lines are rewritten with a Y of 0.00. The stages run in a fixed
' order (read, collect K2101 values, recompute measurement lines, rebuild the header block, append
' measurement lines, write) and pass data through local CollectionDFQLine lists. The process is
' ended with End once the file is written or when the given file is missing.
Imports System.Windows

''' <summary>
''' Interaction logic for Application.xaml
''' </summary>
Partial Public Class Application

    ''' <summary>
    ''' Builds a new AssemblyInfo for the running assembly on every read; DebuggerHidden keeps the
    ''' debugger from stepping into the getter.
    ''' </summary>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <Global.System.Diagnostics.DebuggerHidden()> _
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

    ''' <summary>
    ''' Handles Startup; with no command-line arguments the whole body is skipped, and of several
    ''' arguments only the first is used. Exceptions from any stage land in the Catch at the end.
    ''' </summary>
    Private Sub Application_Startup(ByVal sender As System.Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup
        Try
            If e.Args.Count > 0 Then

                Dim FileName As String = Nothing
                Dim FilePath As String = Nothing
                Dim FileDirectory As String = Nothing

                Dim OriginFile As String = Nothing

                ' Universal keeps every stored line in file order, the measurement list the subset
                ' without a K, MiddlePointY one value per K2101 line; BaseSettings ends up holding
                ' the complete output.
                Dim UniversalFileCollection As New CollectionDFQLine
                Dim BaseSettingsFileCollection As New CollectionDFQLine
                Dim MeasurementPointFileCollection As New CollectionDFQLine
                Dim MeasurementPointCollectionEdited As New CollectionDFQLine
                Dim MiddlePointYCollection As New CollectionDFQLine

                ' File Info ermitteln
                If My.Computer.FileSystem.FileExists(e.Args(0)) = True Then
                    OriginFile = e.Args(0)
                Else
                    ' A missing file ends the process right after the message, before any folder
                    ' or output file is created.
                    System.Windows.MessageBox.Show("Selected File not found / Definierte Datei nicht gefunden. Proof path / Bitte Pfad überprüfen!", "File not found / Datei existiert nicht", MessageBoxButton.OK, MessageBoxImage.Error)
                    End
                End If

                If String.IsNullOrEmpty(OriginFile) = False Then
                    ' GetFileName keeps the extension, so the output file has exactly the source
                    ' file's name.
                    FileName = System.IO.Path.GetFileName(OriginFile)
                    FileDirectory = System.IO.Path.GetDirectoryName(OriginFile)


                    ' Encoding.Default with byte order mark detection: a file with a BOM is read
                    ' in that encoding, otherwise in the system code page.
                    Dim DF As System.IO.StreamReader = New System.IO.StreamReader(OriginFile, System.Text.Encoding.Default, True)
                    While DF.Peek >= 0
                        Dim FileLine As New ClassDFQ

                        Dim CurrentRow As String = DF.ReadLine

                        ' Prüfe ob leere Zeile enthalten ist
                        If CurrentRow.Length > 1 Then
                            ' Lines of zero or one character are dropped from both lists, since
                            ' the test is Length > 1; a line with a capital K anywhere counts only
                            ' as a header line.
                            FileLine.Line = CurrentRow

                            ' Alle Zeilen in UniversalFileCollection speichern
                            UniversalFileCollection.Add(FileLine)

                            ' Prüfe ob Zeile einen K Befehl enthält
                            If Not FileLine.Line.Contains("K") Then
                                ' Alle Meßpunktzeilen in MeasurementPointCollection speichern
                                MeasurementPointFileCollection.Add(FileLine)
                            End If
                        End If
                    End While
                    DF.Close()

                    ' The output goes into a VALVIVIA_PBMS subfolder of the source folder, keeping
                    ' it apart from the source file; the folder is created only when missing.
                    FileDirectory = FileDirectory & "\VALVIVIA_PBMS\"

                    ' Prüfen ob Verzeichnis VALVIVIA_PBMS existiert
                    If System.IO.Directory.Exists(FileDirectory) = False Then
                        System.IO.Directory.CreateDirectory(FileDirectory)
                    End If

                    ' Neuer Dateiname
                    FilePath = FileDirectory & FileName

                    ' Prüfen ob CollectionLines mehr als 0 Zeilen enthält
                    If UniversalFileCollection.Count <= 0 Or MeasurementPointFileCollection.Count <= 0 Then
                        ' Reached when no line was stored or every stored line has a K; Exit Sub
                        ' returns without the End further down, unlike the missing-file case.
                        System.Windows.MessageBox.Show("Please select a file to convert! / Bitte eine Datei zum Konvertieren auswählen!", "no file selected / Keine Datei ausgewählt", MessageBoxButton.OK, MessageBoxImage.Warning)
                        Exit Sub
                    End If


                    ' ##################################
                    ' Zeilen mit K2101 holen und speichern
                    For s As Integer = 0 To UniversalFileCollection.Count - 1
                        Dim MiddlePointY As New ClassDFQ

                        ' Scans all lines in file order, so the nth K2101 value becomes the offset
                        ' for field n of every measurement line.
                        If UniversalFileCollection.Item(s).Line.Contains("K2101") Then
                            ' Token 1 after splitting on single spaces is the value, so "K2101
                            ' 2,25" stores "2.25"; a K2101 line without a space throws at
                            ' MidPoints(1).
                            Dim MidPoints() As String = Split(UniversalFileCollection.Item(s).Line, " ")
                            If MidPoints(1).Contains(",") Then MidPoints(1) = Replace(MidPoints(1), ",", ".")
                            MiddlePointY.Line = MidPoints(1)

                            ' Alle Zeilen in MiddlePointYCollection speichern
                            MiddlePointYCollection.Add(MiddlePointY)
                        End If
                    Next

                    ' ##################################
                    ' Z y-Achse des Mittelpunkts von Meßpunkt abziehen
                    For i As Integer = 0 To MeasurementPointFileCollection.Count - 1
                        ' Starts as Nothing so the first field is written without a leading
                        ' Chr(15) separator.
                        Dim CalculatedYAchse As String = Nothing

                        Dim RemoveYCoord As String = MeasurementPointFileCollection.Item(i).Line
                        ' Kommentare und t-Zeilen müssen entfernt werden
                        ' A trailing Chr(15) is dropped, so every field up to the last is processed.
                        Dim RowData() As String = Split(RemoveYCoord.TrimEnd(Chr(15)), Chr(15))
                        ' Fields are matched to offsets by position, so a line with more fields
                        ' than K2101 values throws at MiddlePointYCollection.Item(z) and ends in
                        ' the Catch.
                        For z As Integer = 0 To RowData.Length - 1

                            ' Falls Koordinate ein Komma enthält, muß es aus Kompatibilitätsgründen durch einen Punkt gestetzt werden
                            If RowData(z).Contains(",") Then RowData(z) = Replace(RowData(z), ",", ".")

                            ' A field with a value alone gets an empty remainder.
                            If Not RowData(z).Contains(Chr(20)) Then RowData(z) &= Chr(20)

                            ' Müssen Kommentare weg -> sonst bleibt die Zahl nach dem Kommentar vorne anhängen
                            Dim RowDataCleaned As String = Replace(Expression:=RowData(z), _
                                                                   Find:=Chr(20), _
                                                                   Replacement:=",", _
                                                                   Start:=1, _
                                                                   Count:=1)

                            ' Alles ab "," entfernen
                            Dim PointY() As String = Split(RowDataCleaned, ",")

                            ' Z y-Achse des Mittelpunkts von Meßpunkt abziehen
                            ' Values are read and written with a dot, whatever the current culture.
                            Dim CalcWork As Double = (Double.Parse(PointY(0), System.Globalization.CultureInfo.InvariantCulture) - Double.Parse(MiddlePointYCollection.Item(z).Line, System.Globalization.CultureInfo.InvariantCulture))
                            ' Always five decimals.
                            Dim SavedVal As String = CalcWork.ToString("0.00000", System.Globalization.CultureInfo.InvariantCulture)


                            ' Commas are turned into dots before the first Chr(20) becomes a
                            ' comma, so the split yields exactly two parts: the value and
                            ' everything after the first Chr(20), later Chr(20) items included.
                            ' Example: field "12,5" with offset "2.25" becomes "12.5," and splits
                            ' into "12.5" and "", then is written as "10.25000" plus Chr(20).
                            If String.IsNullOrEmpty(CalculatedYAchse) = True Then
                                CalculatedYAchse &= SavedVal & Chr(20) & PointY(1)
                            Else
                                CalculatedYAchse &= Chr(15) & SavedVal & Chr(20) & PointY(1)
                            End If

                        Next

                        ' Alle Zeilen in MeasurementPointCollectionEdited speichern
                        Dim MeasurementPointLine As New ClassDFQ
                        ' One edited line per measurement line, in the same order as in the
                        ' source.
                        MeasurementPointLine.Line = CalculatedYAchse
                        MeasurementPointCollectionEdited.Add(MeasurementPointLine)
                    Next


                    ' ##################################
                    ' ##################################
                    '
                    ' Save new Content
                    '
                    ' ##################################
                    ' ##################################
                    For j As Integer = 0 To UniversalFileCollection.Count - 1
                        Dim BaseSettingsLine As New ClassDFQ

                        ' Prüfe ob Zeile einen K-Befehl enthält und speichere sie additiv
                        If UniversalFileCollection.Item(j).Line.Contains("K") Then
                            ' Behandele speziell die Zeilen, wegen Kreis und Ellipse
                            If UniversalFileCollection.Item(j).Line.Contains("K2101") Then
                                ' auf y Koordinate 0 setzen
                                Dim CircleTemp() As String = Split(UniversalFileCollection.Item(j).Line, " ")
                                ' Only the command token is kept and the value becomes 0.00,
                                ' matching the values subtracted above; "K2101 2.25" is written as
                                ' "K2101 0.00".
                                BaseSettingsLine.Line = CircleTemp(0) & " " & "0.00"
                                BaseSettingsFileCollection.Add(BaseSettingsLine)

                            ElseIf UniversalFileCollection.Item(j).Line.Contains("K2110") Then

                                Dim EllipseTemp() As String = Split(UniversalFileCollection.Item(j).Line, " ")
                                ' Takes the second token of the stored line two positions below;
                                ' for K2110 and K2111 alike, fewer than two stored lines after it
                                ' make Item(j + 2) throw.
                                Dim EllipseTempOver() As String = Split(UniversalFileCollection.Item(j + 2).Line, " ")

                                ' Zeilen möglichkeit a)
                                BaseSettingsLine.Line = EllipseTemp(0) & " " & EllipseTempOver(1)
                                BaseSettingsFileCollection.Add(BaseSettingsLine)

                            ElseIf UniversalFileCollection.Item(j).Line.Contains("K2111") Then

                                Dim EllipseTemp() As String = Split(UniversalFileCollection.Item(j).Line, " ")
                                Dim EllipseTempOver() As String = Split(UniversalFileCollection.Item(j + 2).Line, " ")

                                ' Zeilen möglichkeit b)
                                BaseSettingsLine.Line = EllipseTemp(0) & " " & EllipseTempOver(1)
                                BaseSettingsFileCollection.Add(BaseSettingsLine)

                            Else
                                ' andere BaseSettings speichern
                                BaseSettingsLine.Line = UniversalFileCollection.Item(j).Line
                                ' Any other K line is copied unchanged.
                                BaseSettingsFileCollection.Add(BaseSettingsLine)
                            End If
                        Else
                            ' Only the leading run of K lines is rebuilt; K lines after the first
                            ' measurement line are left out of the output.
                            Exit For
                        End If
                    Next


                    ' Bearbeitete MeasurementPoint-Zeilen additiv speichern
                    For k As Integer = 0 To MeasurementPointCollectionEdited.Count - 1
                        ' Measurement lines follow the header block, so all header lines come
                        ' first in the output.
                        Dim EditedLine As New ClassDFQ
                        EditedLine.Line = MeasurementPointCollectionEdited.Item(k).Line
                        BaseSettingsFileCollection.Add(EditedLine)
                    Next


                    ' An existing output is deleted and recreated empty; the writer opens with
                    ' append False, so it overwrites in any case.
                    If My.Computer.FileSystem.FileExists(FilePath) = True Then
                        My.Computer.FileSystem.DeleteFile(FilePath)
                    End If

                    ' create a file
                    Dim myStream As System.IO.FileStream
                    myStream = New System.IO.FileStream(FilePath, System.IO.FileMode.Create)
                    myStream.Close()

                    ' write to file
                    Dim objWriter As System.IO.StreamWriter
                    ' Written in the system default code page, the one the source was read in.
                    objWriter = New System.IO.StreamWriter(FilePath, False, System.Text.Encoding.Default)
                    ' WriteLine ends every line, the last included, with the writer's newline.
                    For CSVLine As Integer = 0 To BaseSettingsFileCollection.Count - 1
                        objWriter.WriteLine(BaseSettingsFileCollection.Item(CSVLine).Line)
                    Next
                    ' Closing flushes the buffered text; the End that follows terminates the
                    ' process after a successful write.
                    objWriter.Close()
                End If
                End
            End If

        Catch ex As Exception
            ' The fixed text goes into the message body and ex.Message into the caption; the sub
            ' then returns without End.
            System.Windows.MessageBox.Show("Error in Sub Application_Startup", ex.Message, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
