Public Module FileProcedures

    '= Files_GetTextOfFile =========================================================
    Public Function Files_GetTextOfFile(ByVal strPath As String, _
        ByRef strText As String) As Boolean
        '--------------------------------------------------------------------------------
        ' Takes the path of a text file and outputs a string variable containing
        ' all of the text.
        '--------------------------------------------------------------------------------
        Dim myReader As IO.StreamReader
        '--------------------------------------------------------------------------------
        If System.IO.File.Exists(strPath) Then
            ' The reader is closed before returning, so the file is not left locked for later
            ' writes.
            myReader = New IO.StreamReader(strPath)
            strText = myReader.ReadToEnd
            myReader.Close()
            Return True
        Else
            ' A missing file only shows a message; strText keeps whatever the caller passed in.
            MsgBox(strPath & " does not exist.")
            Return False
        End If
    End Function

    '= ClearDesktopLog ============================================================
    Public Sub ClearDesktopLog()
        ' Clears a log file on the desktop and initializes it for writing

        Call Files_MakeTextFile(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "log.txt")) ' clear the file

    End Sub

    '= WriteToDesktopLog ============================================================
    Public Sub WriteToDesktopLog(ByVal strOut As String)
        ' Writes a string output to a text file on the desktop
        Call Files_WriteToFile(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "log.txt"), strOut)
    End Sub
    '= Files_GetFileNameToSaveAs ====================================================
    Public Function Files_GetFileNameToSaveAs(ByVal strFilter As String, _
        Optional ByVal strTitle As String = "") As String
        '--------------------------------------------------------------------------------
        Dim myFileNameDialog As New SaveFileDialog
        '--------------------------------------------------------------------------------
        With myFileNameDialog
            ' On cancel FileName stays "", and File.Exists("") is false, so "" is returned and
            ' nothing is deleted.
            .Filter = strFilter
            .Title = strTitle
            ' The user confirms any overwrite here, which is what permits the delete below.
            .OverwritePrompt = True
            .ShowDialog()
        End With
        ' An existing file is removed so the caller always starts from an empty file, even though
        ' appending writers are used elsewhere.
        If IO.File.Exists(myFileNameDialog.FileName) Then IO.File.Delete(myFileNameDialog.FileName)
        Return myFileNameDialog.FileName
    End Function

    '= Files_MakeTextFile ===========================================================
    Public Sub Files_MakeTextFile(ByVal strPath As String)
        '--------------------------------------------------------------------------------
        ' Opens/Creates the named text file
        '--------------------------------------------------------------------------------
        Dim myFile As IO.FileStream
        '--------------------------------------------------------------------------------
        If strPath = vbNullString Then
            Exit Sub
        ElseIf strPath = "" Then
            Exit Sub
        End If

        ' FileMode.CreateNew throws if the file already exists, so the delete must come first. The
        ' net result is an empty file.
        If IO.File.Exists(strPath) Then IO.File.Delete(strPath)
        myFile = IO.File.Open(strPath, IO.FileMode.CreateNew)
        myFile.Close()
        myFile.Dispose()

    End Sub

    '= Files_WriteToFile ========================================================
    Public Function Files_WriteToFile(ByVal strPath As String, _
        ByVal strOutput As String) As Boolean
        '--------------------------------------------------------------------------------
        ' Takes a string and writes it to the end of a text file. Note that this will fail if
        '   the file is open in an application and can't be accessed. It returns true if
        '   the string was written, and false otherwise.
        '--------------------------------------------------------------------------------
        Dim Writer As IO.StreamWriter
        '--------------------------------------------------------------------------------
        If strPath = "" Then
            Return False
        ElseIf strPath = vbNullString Then
            Return False
        End If

        Try
            ' The writer appends and creates the file if missing. ASCII encoding writes any
            ' non-ASCII character as '?'.
            Writer = My.Computer.FileSystem.OpenTextFileWriter(strPath, True, System.Text.Encoding.ASCII)
            Using Writer
                Writer.Write(strOutput)
            End Using
            Return True
        Catch
            Return False
        End Try

    End Function

    '= Files_ReadArrayFromTextFileSelectedByUser ================================
    Public Sub Files_ReadArrayFromTextFileSelectedByUser(ByVal strFilter As String, _
        ByRef strFileName As String, ByRef FileArray As String(), _
        Optional ByRef blnFileOpened As Boolean = False)
        '--------------------------------------------------------------------------------
        ' Takes a text file selected by the user (with a file dialog) and returns
        '   an array with one entry per line in it.
        '------------------------------------------------------------------------------
        Dim Count As Integer, ArraySize As Integer
        Dim myReader As IO.StreamReader
        Dim myNameDialog As New OpenFileDialog
        '------------------------------------------------------------------------------
        blnFileOpened = False
        With myNameDialog
            .Filter = strFilter
            .AddExtension = True
            .CheckFileExists = True
            .ShowDialog()
        End With
        strFileName = myNameDialog.FileName
        ' A cancelled dialog leaves the name empty, so blnFileOpened stays False and FileArray is
        ' untouched.
        If strFileName = "" Then Exit Sub
        ' reads file one line at a time
        myReader = New IO.StreamReader(strFileName)
        ' The first pass only counts lines so the array can be sized exactly. The second pass
        ' fills it. An empty file gives an empty array.
        Do While myReader.Peek <> -1
            myReader.ReadLine()
            ArraySize += 1
        Loop
        myReader.Close()
        ReDim FileArray((ArraySize - 1))
        myReader = New IO.StreamReader(strFileName)
        Do While myReader.Peek <> -1
            ' Surrounding tabs, spaces and stray CR/LF are removed from each line.
            FileArray(Count) = myReader.ReadLine().Trim(vbTab, " ", vbLf, vbCr)
            Count += 1
        Loop
        myReader.Close()
        myReader = Nothing

        ' The flag is set only after at least one line has been stored.
        If strFileName <> "" AndAlso FileArray.Length > 0 Then
            blnFileOpened = True
        End If

    End Sub

    '= Files_ReadArrayFromFilePath ================================================
    Public Function Files_ReadArrayFromFilePath(ByVal strPath As String, _
        ByRef FileArray As String()) As Boolean
        '------------------------------------------------------------------------------
        ' Takes a text file at a given file path and returns an array with one entry
        '   per line in it.
        '------------------------------------------------------------------------------
        Dim intCount As Integer, intArraySize As Integer
        Dim myReader As IO.StreamReader
        '------------------------------------------------------------------------------
        ' reads file one line at a time
        ' An empty file gives an empty array.
        myReader = New IO.StreamReader(strPath)
        Do While myReader.Peek <> -1
            myReader.ReadLine()
            intArraySize = intArraySize + 1
        Loop
        myReader.Close()
        ReDim FileArray(intArraySize - 1)
        myReader = New IO.StreamReader(strPath)
        Do While myReader.Peek <> -1
            ' Only tabs and spaces are trimmed here.
            FileArray(intCount) = myReader.ReadLine().Trim(vbTab, " ")
            intCount += 1
        Loop
        myReader.Close()
        myReader = Nothing

        ' Every path that reaches this line returns True. Failures surface as exceptions.
        Return True
    End Function

    '= Files_RemoveBlankLinesFromArray=========================================================
    Public Sub Files_RemoveBlankLinesFromArray(ByRef FileArray As String())
        '------------------------------------------------------------------------------
        ' Removes blank entries after the text file is read into the array
        '------------------------------------------------------------------------------
        Dim IndexLess As Integer 'number of entries in the final array
        Dim i As Integer
        ' This compacts in place, keeping order: IndexLess is both the count kept and the next
        ' write slot. For example, {"a","","b"} becomes {"a","b"}.
        For i = 0 To FileArray.Length - 1
            ' Only exactly empty entries are dropped. Whitespace-only lines survive unless the
            ' reader trimmed them.
            If FileArray(i) <> "" Then
                IndexLess += 1
                FileArray(IndexLess - 1) = FileArray(i)
            End If
        Next
        ' If every entry is blank, this leaves a zero-length array.
        ReDim Preserve FileArray(IndexLess - 1)

    End Sub

    '= Files_GetFileNameToOpen ======================================================
    Public Function Files_GetFileNameToOpen(ByVal strFilter As String, _
        Optional ByVal strTitle As String = "") As String
        '--------------------------------------------------------------------------------
        Dim myFileNameDialog As New OpenFileDialog
        '--------------------------------------------------------------------------------
        With myFileNameDialog
            .Filter = strFilter
            .Title = strTitle
            .ShowDialog()
        End With
        ' Returns "" when the dialog is cancelled.
        Return myFileNameDialog.FileName
    End Function

End Module
