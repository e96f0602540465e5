' Loads a lower-triangular distance matrix from a text file into a symmetric square array, along
' with a title and one ID per population. ReadMatrixFromTextFile fills the title, count, ID and
' matrix fields, and the read-only properties expose them. The properties hold no data until a
' read succeeds. After blank lines are dropped, the first line is the title, and each later line
' gives an ID followed by its distances to every earlier row.
Option Explicit On

Public Class DistanceMatrix
    Private mTitle As String
    ''' <summary>
    ''' Each below-diagonal value is mirrored above the diagonal, and the diagonal is never written,
    ''' so it stays zero.
    ''' </summary>
    Private mD(,) As Double
    Private mIDs() As String
    Private mNPops As Integer

    Public ReadOnly Property Title() As String
        Get
            Title = mTitle
        End Get
    End Property
    Public ReadOnly Property D() As Double(,)
        Get
            D = mD
        End Get
    End Property
    Public ReadOnly Property IDs() As String()
        Get
            IDs = mIDs
        End Get
    End Property

    Public ReadOnly Property NPops() As Integer
        Get
            NPops = mNPops
        End Get
    End Property
    Public Function ReadMatrixFromTextFile(Optional ByVal strPath As String = "") As Boolean
        Dim intRow As Integer
        Dim strContents(0) As String
        Dim intCol As Integer
        Dim strTemp As String
        Dim strTemp2 As String
        If strPath = "" Then
            strPath = Files_GetFileNameToOpen("Text File |*.txt", "Name of file containing distance matrxix?")
        End If
        If strPath = "" Then
            Return False
        End If
        If Files_ReadArrayFromFilePath(strPath, strContents) = False Then
            Return False
        End If
        Files_RemoveBlankLinesFromArray(strContents)
        mTitle = strContents(0)
        ' Each non-blank line after the title is one population, so four lines give three
        ' populations.
        mNPops = strContents.Length() - 1
        ReDim mIDs(mNPops - 1)
        ReDim mD(mNPops - 1, mNPops - 1)
        Try
            For intRow = 0 To mNPops - 1
                strTemp = strContents(intRow + 1)
                Strings_GetNextString(strTemp, mIDs(intRow), " ", vbTab, "", "", "", "")
                strTemp2 = ""
                ' Row intRow reads exactly intRow values: row 0 reads none, and row 2 reads its
                ' distances to rows 0 and 1.
                For intCol = 0 To intRow - 1
                    Strings_GetNextString(strTemp, strTemp2, " ", vbTab, "", "", "", "")
                    mD(intRow, intCol) = CDbl(strTemp2)
                    mD(intCol, intRow) = mD(intRow, intCol)
                Next
                ' Text still left in strTemp after the expected values makes the load fail, and
                ' rows already stored are left in place.
                If strTemp.Length > 0 Then
                    MessageBox.Show("There seems to be extra text in data for  " & IDs(intRow) & "." & vbCrLf & vbCrLf & "The extra text is: '" & strTemp & "'", "Read Matrix From File", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If
            Next
        Catch
            ' intRow + 2 turns the zero-based row into a one-based line number that counts the
            ' title, measured after blank lines were removed.
            MessageBox.Show("There was an error reading the distance file." & vbCrLf & vbCrLf & "The error occured at line " & (intRow + 2) & "." & vbCrLf & vbCrLf & "The text at that line is : '" & strContents(intRow + 1) & "'" & vbCrLf & vbCrLf & "Windows has described the problem as: " & Err.Description, "Read Distance Matrix", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End Try
        Return True
    End Function
End Class
