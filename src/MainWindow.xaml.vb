' Converts DFQ text files. Each measured field is replaced by its difference from the K2101 value
' at the same position, and K2101 headers are set to 0.00. K2110 and K2111 headers take the value
' from the line two below them. The result is written under the same name into a subfolder beside
' the source. With one file picked, LoadFile only fills the window's collections and SelectedPath,
' and btn_Convert_Click then builds and writes the output and closes the window. With several
' files, LoadFile converts each one itself with the same steps and then ends the application.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Class MainWindow
    ''' <summary>
    ''' Name and extension of the last file read; shown in Tb_FileName after a single-file load.
    ''' </summary>
    Dim SelectedFileName As String = Nothing
    ''' <summary>
    ''' Full output path (source folder, VALVIVIA_PBMS subfolder, same file name), set by LoadFile
    ''' and used by btn_Convert_Click when writing.
    ''' </summary>
    Dim SelectedPath As String = Nothing
    ''' <summary>
    ''' Every line of the source file longer than one character, in file order; btn_Convert_Click
    ''' treats an empty collection as "nothing loaded".
    ''' </summary>
    Dim MyDFQLineCollectionOriginal As New CollectionDFQLine
    ''' <summary>
    ''' Lines of the converted file: the rewritten leading header block followed by the rebuilt
    ''' measured lines.
    ''' </summary>
    Dim MyDFQLineCollectionNew As New CollectionDFQLine
    ''' <summary>
    ''' Second token of each K2101 line, commas turned into dots, in file order; item t is
    ''' subtracted from field t of every measured line.
    ''' </summary>
    Dim MyNominalValueCollection As New CollectionDFQLine
    ''' <summary>
    ''' The subset of the read lines that contain no capital K, treated as measured-value lines.
    ''' </summary>
    Dim MyMeasValueLineCollectionOriginal As New CollectionDFQLine
    ''' <summary>
    ''' One rebuilt line per entry of MyMeasValueLineCollectionOriginal, same order, holding
    ''' differences instead of raw values.
    ''' </summary>
    Dim MyMeasValueLineCollectionNew As New CollectionDFQLine

    ''' <summary>
    ''' DragMove only works while the left button is down, which this event ensures, so the window
    ''' can be dragged by this element.
    ''' </summary>
    Private Sub tb_Main_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Me.DragMove()
    End Sub

    Private Sub btn_Min_Click(sender As Object, e As RoutedEventArgs) Handles btn_Min.Click
        Me.WindowState = WindowState.Minimized
    End Sub

    Private Sub btn_Close_Click(sender As Object, e As RoutedEventArgs) Handles btn_Close.Click
        ' User settings are saved before the window closes.
        My.Settings.Save()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checked means English. btn_Convert_Click reads IsChecked to choose the language of its "no
    ''' file" message.
    ''' </summary>
    Private Sub btn_Language_Checked(sender As Object, e As RoutedEventArgs) Handles btn_Language.Checked
        AppHeader.Content = "PC-DMIS - Valvivia PBMS Converter"
        btn_Close.ToolTip = "exit"
        btn_Min.ToolTip = "minimize"
        btn_Language.ToolTip = "German"
        lbl_FileName.Content = "DFQ File:"
        Btn_LoadFile.ToolTip = "load file..."
        btn_Convert.ToolTip = "convert file..."
    End Sub

    ''' <summary>
    ''' Unchecked means German, and this is also what an unset IsChecked yields in
    ''' btn_Convert_Click.
    ''' </summary>
    Private Sub btn_Language_Unchecked(sender As Object, e As RoutedEventArgs) Handles btn_Language.Unchecked
        AppHeader.Content = "PC-DMIS - Valvivia PBMS Konverter"
        btn_Close.ToolTip = "schliessen"
        btn_Min.ToolTip = "verkleinern"
        btn_Language.ToolTip = "Englisch"
        lbl_FileName.Content = "DFQ Datei:"
        Btn_LoadFile.ToolTip = "Datei laden..."
        btn_Convert.ToolTip = "Datei konvertieren..."
    End Sub

    ''' <summary>
    ''' Returns True only after a single file has been read into the collections. A cancelled
    ''' dialog, an error or a failed batch file returns False. The several-file branch converts and
    ''' writes each file here and then ends the program.
    ''' </summary>
    Private Function LoadFile() As Boolean
        Try
            Dim mydlg As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog()
            mydlg.Multiselect = True
            mydlg.DefaultExt = ".dfq" ' Default file extension
            mydlg.Filter = "Q-DAS File |*.dfq" ' Filter files by extension
            mydlg.CheckFileExists = True
            mydlg.CheckPathExists = True
            ' ShowDialog returns a nullable Boolean; the comparison below is False both for a
            ' cancelled dialog and for Nothing.
            Dim result? As Boolean = mydlg.ShowDialog()
            If result = True Then
                ' A single file is only loaded here; the conversion waits for btn_Convert_Click.
                If mydlg.FileNames.Count() = 1 Then
                    ' Emptied first so lines from a previously loaded file do not mix with the new
                    ' one.
                    MyDFQLineCollectionOriginal.Clear()
                    MyDFQLineCollectionNew.Clear()
                    MyNominalValueCollection.Clear()
                    MyMeasValueLineCollectionOriginal.Clear()
                    MyMeasValueLineCollectionNew.Clear()

                    SelectedFileName = Path.GetFileName(mydlg.FileName)
                    ' Output goes to a VALVIVIA_PBMS subfolder beside the source file, under the
                    ' same file name.
                    SelectedPath = Path.GetDirectoryName(mydlg.FileName) & "\VALVIVIA_PBMS\"

                    ' The output folder is created at load time, so it exists before
                    ' btn_Convert_Click writes into it.
                    If Not Directory.Exists(SelectedPath) Then
                        Directory.CreateDirectory(SelectedPath)
                    End If
                    ' SelectedPath now holds the full output file path rather than the folder.
                    SelectedPath = SelectedPath & SelectedFileName
                    If mydlg.FileNames.Count() > 0 Then
                        If mydlg.FileName.Length > 0 Then
                            ' Byte-order marks are honoured when reading; otherwise the system
                            ' code page is used, as it is for the writer later.
                            Dim myLineStreamReader As New StreamReader(mydlg.FileName, System.Text.Encoding.Default, True)
                            Dim _CreateDFQLine As ClassDFQ
                            Dim TmpLine As String = Nothing
                            ' Peek returns -1 at end of file, ending the loop.
                            While myLineStreamReader.Peek() >= 0
                                _CreateDFQLine = New ClassDFQ
                                TmpLine = myLineStreamReader.ReadLine
                                ' Empty and one-character lines are skipped, so they appear in
                                ' neither collection nor in the output.
                                If TmpLine.Length > 1 Then
                                    _CreateDFQLine.Line = TmpLine
                                    MyDFQLineCollectionOriginal.Add(_CreateDFQLine)
                                    ' Contains is case-sensitive, so only an uppercase K moves a
                                    ' line out of the measured set. A line may be in both
                                    ' collections only if it is in the first.
                                    If _CreateDFQLine.Line.Contains("K") = False Then
                                        MyMeasValueLineCollectionOriginal.Add(_CreateDFQLine)
                                    End If

                                End If

                            End While
                            ' The reader is closed here on success; the loop itself has no Using
                            ' block.
                            myLineStreamReader.Close()
                        End If
                    End If
                ElseIf mydlg.FileNames.Count() > 1 Then
                    ' Each selected file is read, converted and written in turn. After the loop
                    ' the End statement terminates the application, so this branch never returns
                    ' to Btn_LoadFile_Click.
                    For Each selectedFile In mydlg.FileNames
                        ' Folder of this file with a trailing backslash; the file name is appended
                        ' to rebuild the read path.
                        Dim DateiPfad As String = System.IO.Path.GetDirectoryName(selectedFile) & "\"

                        ' Cleared per file so each output holds only its own source's lines.
                        MyDFQLineCollectionOriginal.Clear()
                        MyDFQLineCollectionNew.Clear()
                        MyNominalValueCollection.Clear()
                        MyMeasValueLineCollectionOriginal.Clear()
                        MyMeasValueLineCollectionNew.Clear()

                        If String.IsNullOrEmpty(selectedFile) = False Then
                            SelectedFileName = System.IO.Path.GetFileName(selectedFile)
                            Dim myLineStreamReader As New StreamReader(DateiPfad & SelectedFileName, System.Text.Encoding.Default, True)
                            Dim _CreateDFQLine As ClassDFQ
                            Dim TmpLine As String = Nothing
                            While myLineStreamReader.Peek() >= 0
                                _CreateDFQLine = New ClassDFQ
                                TmpLine = myLineStreamReader.ReadLine
                                If TmpLine.Length > 1 Then
                                    _CreateDFQLine.Line = TmpLine
                                    MyDFQLineCollectionOriginal.Add(_CreateDFQLine)
                                    If _CreateDFQLine.Line.Contains("K") = False Then
                                        MyMeasValueLineCollectionOriginal.Add(_CreateDFQLine)
                                    End If

                                End If

                            End While
                            myLineStreamReader.Close()

                            ' Each file's output goes to a subfolder of that file's own folder,
                            ' which may differ between files.
                            DateiPfad = DateiPfad & "VALVIVIA_PBMS\"
                            If Not Directory.Exists(DateiPfad) Then
                                Directory.CreateDirectory(DateiPfad)
                            End If
                            SelectedPath = DateiPfad & SelectedFileName

                            ' A file with no usable lines or no measured lines stops the batch at
                            ' that point. Files already written stay as they are.
                            If (MyDFQLineCollectionOriginal.Count <= 0) Or (MyMeasValueLineCollectionOriginal.Count <= 0) Then
                                MessageBox.Show("Please select a file to convert! / Bitte eine Datei zum Konvertieren auswählen!", "no file selected / Keine Datei ausgewählt", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                Return False
                            End If

                            ' Nominalwerte auslesen
                            For i As Integer = 0 To MyDFQLineCollectionOriginal.Count - 1
                                ' The steps from here to the write repeat those of
                                ' btn_Convert_Click, whose comments apply, but run once per file.
                                Dim _NominalDFQLine As New ClassDFQ
                                If MyDFQLineCollectionOriginal.Item(i).Line.Contains("K2101") Then
                                    Dim tmpNominalLine As String = MyDFQLineCollectionOriginal.Item(i).Line
                                    Dim tmpNominalArray() As String = Split(tmpNominalLine, " ")
                                    If tmpNominalArray(1).Contains(",") Then
                                        tmpNominalArray(1) = Replace(tmpNominalArray(1), ",", ".")
                                    End If
                                    _NominalDFQLine.Line = tmpNominalArray(1)

                                    MyNominalValueCollection.Add(_NominalDFQLine)
                                End If
                            Next

                            ' Istwerte auslesen
                            For i As Integer = 0 To MyMeasValueLineCollectionOriginal.Count - 1
                                Dim tmpMeasValueLine As String = Nothing
                                Dim tmpIstWert As String = MyMeasValueLineCollectionOriginal.Item(i).Line
                                Dim tmpIstValueArray() As String = Split(tmpIstWert.TrimEnd(Chr(15)), Chr(15))
                                For t As Integer = 0 To tmpIstValueArray.Length - 1
                                    If tmpIstValueArray(t).Contains(",") Then
                                        tmpIstValueArray(t) = Replace(tmpIstValueArray(t), ",", ".")
                                    End If
                                    If Not tmpIstValueArray(t).Contains(Chr(20)) Then tmpIstValueArray(t) &= Chr(20)

                                    Dim tmpWert As String = Replace(tmpIstValueArray(t), Chr(20), ",", 1, 1)

                                    Dim tmpIstwertArray() As String = Split(tmpWert, ",")

                                    ' Pairs field t with the t-th nominal exactly as in
                                    ' btn_Convert_Click; a nominal list shorter than the fields
                                    ' throws and ends the batch in the Catch.
                                    Dim tmpError As Double = Double.Parse(tmpIstwertArray(0), System.Globalization.CultureInfo.InvariantCulture) - Double.Parse(MyNominalValueCollection.Item(t).Line, System.Globalization.CultureInfo.InvariantCulture)
                                    Dim MyCalculatedError As String = tmpError.ToString("0.00000", System.Globalization.CultureInfo.InvariantCulture)

                                    If String.IsNullOrEmpty(tmpMeasValueLine) Then
                                        tmpMeasValueLine &= MyCalculatedError & Chr(20) & tmpIstwertArray(1)
                                    Else
                                        tmpMeasValueLine &= Chr(15) & MyCalculatedError & Chr(20) & tmpIstwertArray(1)
                                    End If

                                Next

                                Dim _ISTDFQLine As New ClassDFQ
                                _ISTDFQLine.Line = tmpMeasValueLine
                                MyMeasValueLineCollectionNew.Add(_ISTDFQLine)

                            Next

                            ' Alles aussortieren was nicht in die neue DFQ-Datei kommen soll
                            For I As Integer = 0 To MyDFQLineCollectionOriginal.Count - 1
                                Dim _NewDFQLine As New ClassDFQ
                                ' Copying stops at the first line without a K, so only the leading
                                ' header block is kept.
                                If MyDFQLineCollectionOriginal.Item(I).Line.Contains("K") = False Then
                                    Exit For
                                Else
                                    Dim tmpNominalLine As String = Nothing
                                    If MyDFQLineCollectionOriginal.Item(I).Line.Contains("K2101") Then
                                        tmpNominalLine = MyDFQLineCollectionOriginal.Item(I).Line
                                        Dim tmpNominalArray() As String = Split(tmpNominalLine, " ")
                                        _NewDFQLine.Line = tmpNominalArray(0) & " 0.00"
                                        MyDFQLineCollectionNew.Add(_NewDFQLine)
                                    ElseIf MyDFQLineCollectionOriginal.Item(I).Line.Contains("K2110") Then
                                        Dim tmpOberenGrenzAbweichungLine() As String = Split(MyDFQLineCollectionOriginal.Item(I).Line, " ")
                                        ' Line I+2 must exist; otherwise the index throws and the
                                        ' Catch reports it.
                                        Dim tmpUntereGrenzAbweichungLine() As String = Split(MyDFQLineCollectionOriginal.Item(I + 2).Line, " ")
                                        _NewDFQLine.Line = tmpOberenGrenzAbweichungLine(0) & " " & tmpUntereGrenzAbweichungLine(1)
                                        MyDFQLineCollectionNew.Add(_NewDFQLine)
                                    ElseIf MyDFQLineCollectionOriginal.Item(I).Line.Contains("K2111") Then
                                        Dim tmpOberenGrenzAbweichungLine() As String = Split(MyDFQLineCollectionOriginal.Item(I).Line, " ")
                                        Dim tmpUntereGrenzAbweichungLine() As String = Split(MyDFQLineCollectionOriginal.Item(I + 2).Line, " ")
                                        _NewDFQLine.Line = tmpOberenGrenzAbweichungLine(0) & " " & tmpUntereGrenzAbweichungLine(1)
                                        MyDFQLineCollectionNew.Add(_NewDFQLine)
                                    Else
                                        _NewDFQLine.Line = MyDFQLineCollectionOriginal.Item(I).Line
                                        MyDFQLineCollectionNew.Add(_NewDFQLine)
                                    End If
                                End If
                            Next

                            ' neue Ist-/ Fehlerdaten anhängen
                            For J As Integer = 0 To MyMeasValueLineCollectionNew.Count() - 1
                                Dim _NewISTDFQLine As New ClassDFQ
                                _NewISTDFQLine.Line = MyMeasValueLineCollectionNew.Item(J).Line
                                MyDFQLineCollectionNew.Add(_NewISTDFQLine)
                            Next

                            ' Neue Datei erstellen
                            If My.Computer.FileSystem.FileExists(SelectedPath) Then
                                My.Computer.FileSystem.DeleteFile(SelectedPath)
                            End If
                            ' Creating and closing an empty file first, then opening the writer
                            ' with append False, leaves exactly the new lines in the file.
                            Dim myFileStream As New FileStream(SelectedPath, FileMode.Create)
                            myFileStream.Close()
                            Dim myStreamWriter As New StreamWriter(SelectedPath, False, System.Text.Encoding.Default)
                            For Zeile As Integer = 0 To MyDFQLineCollectionNew.Count - 1
                                myStreamWriter.WriteLine(MyDFQLineCollectionNew.Item(Zeile).Line)
                            Next
                            myStreamWriter.Close()
                        End If
                    Next
                    End
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any exception from reading, parsing or writing ends up here. A reader opened before
            ' the failure is not closed by this path.
            MessageBox.Show(ex.Message, "Fehler bei der Funktion LoadFile", MessageBoxButton.OK, MessageBoxImage.Error)
            ' Lines read before the failure are dropped, so btn_Convert_Click does not run on them.
            MyDFQLineCollectionOriginal.Clear()
            ' The False result keeps Btn_LoadFile_Click from showing the file name.
            Return False
        End Try
        ' Reached after success; a cancelled dialog, an aborted batch or an error returns False.
        Return True
    End Function

    ''' <summary>
    ''' The file name box changes only after a successful single-file load.
    ''' </summary>
    Private Sub Btn_LoadFile_Click(sender As Object, e As RoutedEventArgs) Handles Btn_LoadFile.Click
        If LoadFile() Then
            Tb_FileName.Text = SelectedFileName
        End If
    End Sub

    ''' <summary>
    ''' Needs a prior single-file LoadFile: it reads the original collections and writes to
    ''' SelectedPath. On success the window closes; on failure the error is shown and the window
    ''' stays open.
    ''' </summary>
    Private Sub btn_Convert_Click(sender As Object, e As RoutedEventArgs) Handles btn_Convert.Click
        Try
            ' Also catches the state after a LoadFile error, which empties the original line
            ' collection.
            If (MyDFQLineCollectionOriginal.Count <= 0) Or (MyMeasValueLineCollectionOriginal.Count <= 0) Then
                ' IsChecked is nullable; Nothing counts as False here, giving the German message.
                If btn_Language.IsChecked Then
                    MessageBox.Show("Please select a file to convert!", "no file selected", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Else
                    MessageBox.Show("Bitte eine Datei zum Konvertieren auswählen!", "Keine Datei ausgewählt", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End If
                Return
            End If

            ' Cleared so a second click after a failed conversion does not append to them again.
            MyDFQLineCollectionNew.Clear()
            MyNominalValueCollection.Clear()
            MyMeasValueLineCollectionNew.Clear()

            ' Nominalwerte auslesen
            For i As Integer = 0 To MyDFQLineCollectionOriginal.Count - 1
                Dim _NominalDFQLine As New ClassDFQ
                If MyDFQLineCollectionOriginal.Item(i).Line.Contains("K2101") Then
                    Dim tmpNominalLine As String = MyDFQLineCollectionOriginal.Item(i).Line
                    ' Splits on single spaces. For "K2101 10,00" token 1 is "10,00", stored as
                    ' "10.00". A line with no space makes index 1 throw, caught below.
                    Dim tmpNominalArray() As String = Split(tmpNominalLine, " ")
                    If tmpNominalArray(1).Contains(",") Then
                        tmpNominalArray(1) = Replace(tmpNominalArray(1), ",", ".")
                    End If
                    _NominalDFQLine.Line = tmpNominalArray(1)

                    MyNominalValueCollection.Add(_NominalDFQLine)
                End If
            Next

            ' Istwerte auslesen
            For i As Integer = 0 To MyMeasValueLineCollectionOriginal.Count - 1
                Dim tmpMeasValueLine As String = Nothing
                Dim tmpIstWert As String = MyMeasValueLineCollectionOriginal.Item(i).Line
                ' Chr(15) separates fields within a measured line; inside a field, Chr(20)
                ' separates the value from the rest, which is copied unchanged.
                ' A trailing Chr(15) is dropped, so every field up to the last is converted.
                Dim tmpIstValueArray() As String = Split(tmpIstWert.TrimEnd(Chr(15)), Chr(15))
                ' Example: "10,02<Chr 20>rest<Chr 15>9,98" gives fields "10.02<Chr 20>rest" and
                ' "9.98<Chr 20>". These become "10.02,rest" and "9.98,", whose parts are value and
                ' remainder.
                For t As Integer = 0 To tmpIstValueArray.Length - 1
                    ' The swap runs over the whole field, remainder included. As a result the
                    ' comma inserted below is the only one, and the split yields exactly two
                    ' parts.
                    If tmpIstValueArray(t).Contains(",") Then
                        tmpIstValueArray(t) = Replace(tmpIstValueArray(t), ",", ".")
                    End If

                    ' A field with a value alone gets a Chr(20), so its remainder is empty.
                    If Not tmpIstValueArray(t).Contains(Chr(20)) Then tmpIstValueArray(t) &= Chr(20)

                    ' Exactly the first Chr(20) becomes a comma.
                    Dim tmpWert As String = Replace(tmpIstValueArray(t), Chr(20), ",", 1, 1)

                    ' Element 0 is the value to parse; element 1 is the remainder written back
                    ' after the difference, empty if the field had none.
                    Dim tmpIstwertArray() As String = Split(tmpWert, ",")

                    ' Field t is paired by position with the t-th K2101 nominal, so the header
                    ' must list nominals in field order. Fewer nominals than fields makes Item(t)
                    ' throw. Measured 10.02 minus nominal 10.00 gives "0.02000", with a dot in
                    ' any culture.
                    Dim tmpError As Double = Double.Parse(tmpIstwertArray(0), System.Globalization.CultureInfo.InvariantCulture) - Double.Parse(MyNominalValueCollection.Item(t).Line, System.Globalization.CultureInfo.InvariantCulture)
                    ' Five decimals, invariant culture: 9.98 minus 10.00 is written as "-0.02000".
                    Dim MyCalculatedError As String = tmpError.ToString("0.00000", System.Globalization.CultureInfo.InvariantCulture)

                    ' Only the first field of a line goes without a leading Chr(15); the formatted
                    ' difference is never empty, so later fields always take the separator branch.
                    If String.IsNullOrEmpty(tmpMeasValueLine) Then
                        tmpMeasValueLine &= MyCalculatedError & Chr(20) & tmpIstwertArray(1)
                    Else
                        tmpMeasValueLine &= Chr(15) & MyCalculatedError & Chr(20) & tmpIstwertArray(1)
                    End If

                Next

                Dim _ISTDFQLine As New ClassDFQ
                _ISTDFQLine.Line = tmpMeasValueLine
                MyMeasValueLineCollectionNew.Add(_ISTDFQLine)
            Next

            ' Alles aussortieren was nicht in die neue DFQ-Datei kommen soll
            For I As Integer = 0 To MyDFQLineCollectionOriginal.Count - 1
                Dim _NewDFQLine As New ClassDFQ
                ' Copying ends at the first line without a capital K. Any K lines after it are
                ' neither copied nor rewritten.
                If MyDFQLineCollectionOriginal.Item(I).Line.Contains("K") = False Then
                    Exit For
                Else
                    If MyDFQLineCollectionOriginal.Item(I).Line.Contains("K2101") Then
                        Dim tmpNominalLine As String = MyDFQLineCollectionOriginal.Item(I).Line
                        Dim tmpNominalArray() As String = Split(tmpNominalLine, " ")
                        ' Keeps the key token and replaces the value: "K2101 10,00" becomes "K2101
                        ' 0.00".
                        _NewDFQLine.Line = tmpNominalArray(0) & " 0.00"
                        MyDFQLineCollectionNew.Add(_NewDFQLine)
                    ElseIf MyDFQLineCollectionOriginal.Item(I).Line.Contains("K2110") Then
                        ' The line keeps its own key but takes the second token of the line two
                        ' below. For "K2110 5" with "X 7" two lines later, the result is "K2110
                        ' 7".
                        Dim tmpOberenGrenzAbweichungLine() As String = Split(MyDFQLineCollectionOriginal.Item(I).Line, " ")
                        ' If fewer than two lines follow, or that line has no space, the index
                        ' throws and the Catch shows the error.
                        Dim tmpUntereGrenzAbweichungLine() As String = Split(MyDFQLineCollectionOriginal.Item(I + 2).Line, " ")
                        _NewDFQLine.Line = tmpOberenGrenzAbweichungLine(0) & " " & tmpUntereGrenzAbweichungLine(1)
                        MyDFQLineCollectionNew.Add(_NewDFQLine)
                    ElseIf MyDFQLineCollectionOriginal.Item(I).Line.Contains("K2111") Then
                        ' Handled exactly like K2110: own key, value taken from two lines below.
                        Dim tmpOberenGrenzAbweichungLine() As String = Split(MyDFQLineCollectionOriginal.Item(I).Line, " ")
                        Dim tmpUntereGrenzAbweichungLine() As String = Split(MyDFQLineCollectionOriginal.Item(I + 2).Line, " ")
                        _NewDFQLine.Line = tmpOberenGrenzAbweichungLine(0) & " " & tmpUntereGrenzAbweichungLine(1)
                        MyDFQLineCollectionNew.Add(_NewDFQLine)
                    Else
                        ' Other header lines are copied unchanged.
                        _NewDFQLine.Line = MyDFQLineCollectionOriginal.Item(I).Line
                        MyDFQLineCollectionNew.Add(_NewDFQLine)
                    End If
                End If
            Next

            ' neue Ist-/ Fehlerdaten anhängen
            For J As Integer = 0 To MyMeasValueLineCollectionNew.Count() - 1
                Dim _NewISTDFQLine As New ClassDFQ
                _NewISTDFQLine.Line = MyMeasValueLineCollectionNew.Item(J).Line
                MyDFQLineCollectionNew.Add(_NewISTDFQLine)
            Next

            ' Neue Datei erstellen
            If My.Computer.FileSystem.FileExists(SelectedPath) Then
                My.Computer.FileSystem.DeleteFile(SelectedPath)
            End If
            ' Creating and closing the file first, then writing with append False, leaves exactly
            ' the new lines in it.
            Dim myFileStream As New FileStream(SelectedPath, FileMode.Create)
            myFileStream.Close()
            ' Written in the system code page, the same fallback encoding the reader used.
            Dim myStreamWriter As New StreamWriter(SelectedPath, False, System.Text.Encoding.Default)
            For Zeile As Integer = 0 To MyDFQLineCollectionNew.Count - 1
                myStreamWriter.WriteLine(MyDFQLineCollectionNew.Item(Zeile).Line)
            Next
            ' Closing flushes the buffered lines to disk; an exception before this leaves the
            ' writer open.
            myStreamWriter.Close()

            ' The window closes after a successful conversion.
            Me.Close()

        Catch ex As Exception
            ' The collections remain loaded, so the user can retry; the clears at the top keep a
            ' retry from appending duplicates.
            MessageBox.Show(ex.Message, "Error Sub btn_Convert_Click", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


End Class
