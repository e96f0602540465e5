''' <summary>
''' Level 0 holds the samples, indexed by their position in PopIDs. Each higher level groups the
''' taxa of the level below.
''' </summary>
Public Class Hierarchy

    Public ID As String
    Public LevelIDs() As String 'NLevels
    Public TaxaIDs(,) As String 'disaggregated, NLevels, NSamples
    Public NLevels As Integer
    Public NTaxa As Integer
    Public NSamples As Integer
    Public NTaxaInLevel() As Integer 'NLevels
    Public NTaxaInTaxa(,) As Integer 'NLevels, NTaxa
    Public MaxNTaxaInLevel As Integer
    Public MaxNTaxaInTaxon As Integer
    ''' <summary>
    ''' TaxaInTaxa(level, parent, i) is the i-th direct child, at level-1, of a taxon at the given
    ''' level.
    ''' </summary>
    Public TaxaInTaxa(,,) As Integer 'NLevels, NTaxa, NTaxa
    Public LevelOfTaxon() As Integer
    ''' <summary>
    ''' Containers(level, taxon, k) is the index of the taxon at level k that contains this taxon.
    ''' Unused cells hold -1.
    ''' </summary>
    Public Containers(,,) As Integer '(NLevels, NSamples, NLevels)

    '= OpenHierarchyFile ========================================================
    Public Function OpenHierarchyFile(ByRef PopIDs() As String, _
        Optional ByVal strPath As String = "") As Boolean
        '--------------------------------------------------------------------------------
        ' Opens a text file with hierarchical data
        '--------------------------------------------------------------------------------
        Dim blnFileOpened As Boolean
        Dim FileArray() As String
        Dim strLine As String
        Dim strWord As String
        Dim i As Integer, j As Integer, k As Integer
        Dim Found As Boolean
        Dim R As Integer
        Dim RawData(,) As String
        Dim FileLength As Integer
        Dim PopNumberHierarchy As Integer
        Dim PopNumberAllele As Integer
        Dim k1 As Integer
        Dim Temp As Integer

        OpenHierarchyFile = False

        If strPath = "" Then 'get file path by prompting user with the open file dialog
            Call Files_ReadArrayFromTextFileSelectedByUser("GENEPOP (*.*)|*.*", strPath, FileArray, blnFileOpened)
            If blnFileOpened = False Then Exit Function 'the file open dialog was canceled out
        Else
            Call Files_ReadArrayFromFilePath(strPath, FileArray)
        End If

        '=== read text to string array ==
        Call Files_RemoveBlankLinesFromArray(FileArray)
        FileLength = FileArray.GetLength(0)

        ' A line left empty by this cleanup aborts the whole load with no partial result.
        For R = 0 To FileLength - 1
            FileArray(R) = Strings.Strings_StringWithoutJunk(FileArray(R), "SPACE", "TAB", "", "", "", "")
            If FileArray(R) = "" Then
                MsgBox("Blank lines are detected in the 'Hierarchy' file. Please remove them before proceeding.")
                OpenHierarchyFile = False
                Exit Function
            End If
        Next
        ' The first line holds the level names. Every other line is one sample.
        NSamples = FileLength - 1
        '=== get number of levels and labels ==
        strLine = FileArray(0)
        ' This loop runs at least once, so the header always yields at least one level. Words
        ' split on tab, space or comma. The count starts again from 0 on every load.
        NLevels = 0
        Do
            NLevels = NLevels + 1
            Strings.Strings_GetNextString(strLine, strWord, "TAB", "SPACE", "COMMA", "", "", "")
        Loop Until strLine = ""
        ReDim LevelIDs(NLevels - 1)
        strLine = FileArray(0)
        For j = 0 To NLevels - 1
            Strings.Strings_GetNextString(strLine, strWord, "TAB", "SPACE", "COMMA", "", "", "")
            LevelIDs(j) = strWord
        Next
        '=== get all strings for all levels, in disaggregated form ==
        ReDim RawData(NLevels - 1, NSamples - 1)
        For i = 1 To FileLength - 1
            PopNumberHierarchy = i - 1
            strLine = FileArray(i)
            For j = 0 To NLevels - 1
                Strings.Strings_GetNextString(strLine, strWord, "TAB", "SPACE", "COMMA", "", "", "")
                RawData(j, PopNumberHierarchy) = strWord
            Next
        Next
        '=== Build containers array with double for loop through level and populations and PopIDs ==
        ReDim Containers(NLevels - 1, NSamples - 1, NLevels - 1)
        FillArray(Containers, -1)
        ReDim NTaxaInLevel(NLevels - 1)
        ReDim TaxaIDs(NLevels - 1, NSamples - 1)
        For PopNumberHierarchy = 0 To NSamples - 1
            strWord = RawData(0, PopNumberHierarchy)
            ' File row order may differ from PopIDs order. Level-0 taxa are stored by PopIDs
            ' position, which must be below NSamples, and each sample may be listed only once.
            PopNumberAllele = Array.IndexOf(PopIDs, strWord)
            If PopNumberAllele = -1 OrElse PopNumberAllele >= NSamples OrElse TaxaIDs(0, PopNumberAllele) IsNot Nothing Then
                MsgBox("Sample name '" & strWord & "' found in file that doesn't match data file that is open, or is listed twice.")
                OpenHierarchyFile = False
                Exit Function
            End If
            TaxaIDs(0, PopNumberAllele) = PopIDs(PopNumberAllele)
            Containers(0, PopNumberAllele, 0) = PopNumberAllele
            For j = 1 To NLevels - 1
                '= Look thru known taxa in level to see if there is a match =
                strWord = RawData(j, PopNumberHierarchy)
                Found = False
                For k = 0 To NTaxaInLevel(j)
                    If strWord = TaxaIDs(j, k) Then
                        Temp = k
                        Found = True
                        Exit For
                    End If
                Next
                If Found = False Then
                    ' Taxa at a level are numbered in order of first appearance. For example,
                    ' regions A, B, A become 0, 1, 0.
                    NTaxaInLevel(j) += 1
                    Temp = NTaxaInLevel(j) - 1
                    TaxaIDs(j, Temp) = strWord
                End If
                Containers(0, PopNumberAllele, j) = Temp
            Next
        Next
        ' Level 0 is set here because its taxa are the samples themselves, not names discovered in
        ' the loop.
        NTaxaInLevel(0) = NSamples
        '=== Build array of direct descendents ==
        ReDim NTaxaInTaxa(NLevels - 1, NSamples - 1)
        ' No level can hold more taxa than there are samples, so NSamples bounds both taxon
        ' dimensions.
        ReDim TaxaInTaxa(NLevels - 1, NSamples - 1, NSamples - 1)
        'initialize with non-taxa
        For j = 0 To NLevels - 1
            For Temp = 0 To NSamples - 1
                For k = 0 To NSamples - 1
                    TaxaInTaxa(j, Temp, k) = -1
                Next
            Next
        Next
        For PopNumberHierarchy = 0 To NSamples - 1
            For j = 1 To NLevels - 1
                Temp = Containers(0, PopNumberHierarchy, j - 1) 'child taxon
                k = Containers(0, PopNumberHierarchy, j) 'parent taxon
                Found = False
                ' This skip keeps each child listed once under its parent, however many samples
                ' share it.
                For k1 = 0 To NTaxaInTaxa(j, k) - 1
                    If TaxaInTaxa(j, k, k1) = Temp Then
                        Found = True
                        Exit For
                    End If
                Next
                If Found = False Then
                    NTaxaInTaxa(j, k) += 1
                    k1 = NTaxaInTaxa(j, k)
                    TaxaInTaxa(j, k, k1 - 1) = Temp
                End If
            Next
        Next
        '=== Build containers array for all taxa at levels other than 0 ==
        For j = 1 To NLevels - 1 'performing aggregation: for all taxa at levels other than 0 --> lowest level
            For Temp = 0 To NTaxaInLevel(j)
                For k = 0 To NSamples - 1
                    If Containers(0, k, j) = Temp Then
                        'perform aggregation at the level
                        For k1 = j To NLevels - 1
                            ' Containers for a higher taxon are copied from the first sample found
                            ' in it. This assumes every taxon has a single parent chain.
                            Containers(j, Temp, k1) = Containers(0, k, k1)
                        Next
                        Exit For
                    End If
                Next
            Next
        Next
        OpenHierarchyFile = True

    End Function

    '= SelectSamplesFromHierarchy ===============================================
    Public Function SelectSamplesFromHierarchy(ByRef NSamplesPerTaxon() As Integer) As Integer()
        '--------------------------------------------------------------------------------
        ' Returns a selection of samples for simulation for a hierarchy
        '--------------------------------------------------------------------------------
        Dim NTaxaStacked() As Integer
        Dim Length As Integer
        Dim i As Integer, j As Integer  'loops
        Dim NTaxaAbove As Integer 'number of taxa in matched taxon above the one we're looping through
        Dim NTaxaHere As Integer
        Dim ChooseCounter As Integer, c As Integer
        Dim chosen As Integer
        Dim RanArray() As Integer
        Dim Length1 As Integer
        Dim NTaxaSampled() As Integer
        Dim t As Integer
        Dim ChosenContainers As Integer(,)

        ReDim NTaxaStacked(NLevels - 1)
        NTaxaStacked(NLevels - 1) = NTaxaInLevel(NLevels - 1)
        ' This counts taxa selected per level. Example: 3 top taxa with 4 drawn per taxon at level
        ' 1 and 2 at level 0 give 3, 12 and 24.
        For j = NLevels - 2 To 0 Step -1
            NTaxaStacked(j) = NTaxaStacked(j + 1) * NSamplesPerTaxon(j)
        Next
        Length1 = NTaxaStacked(0)
        ReDim NTaxaSampled(Length1 - 1)
        ReDim ChosenContainers(NLevels - 1, Length1 - 1)
        ' Every top-level taxon is kept. Random draws start one level below.
        For i = 0 To NTaxaInLevel(NLevels - 1) - 1
            ChosenContainers(NLevels - 1, i) = i
        Next
        '== main loop ==
        For j = NLevels - 2 To 0 Step -1
            NTaxaAbove = NSamplesPerTaxon(j)
            NTaxaHere = NTaxaStacked(j + 1)
            ChooseCounter = 0
            For chosen = 0 To NTaxaHere - 1
                c = ChosenContainers(j + 1, chosen)
                Length = NTaxaInTaxa(j + 1, c)
                ' Indices fall in 0..Length-1 and point into this parent's own child list.
                RanArray = RandomNumbers.RandomIntegers(NTaxaAbove, 0, Length - 1)
                For t = 0 To NTaxaAbove - 1
                    ' Children drawn for one parent are stored contiguously, so the output is
                    ' grouped by ancestor.
                    ChosenContainers(j, ChooseCounter) = TaxaInTaxa(j + 1, c, RanArray(t))
                    ChooseCounter += 1
                Next
            Next
        Next
        For i = 0 To Length1 - 1
            NTaxaSampled(i) = ChosenContainers(0, i)
        Next
        SelectSamplesFromHierarchy = NTaxaSampled

    End Function

    '= HierarchyToString ========================================================
    Public Function HierarchyToString() As String
        '--------------------------------------------------------------------------------
        ' Converts the hierarchy, with assignments above, to a string
        '--------------------------------------------------------------------------------
        Dim i As Integer
        '--------------------------------------------------------------------------------
        For i = 0 To NTaxaInLevel(NLevels - 1) - 1
            HierarchyToString = HierarchyToString & TaxonString(NLevels - 1, i)
        Next i
        ' This drops the final vbCrLf, which is two characters.
        HierarchyToString = Left(HierarchyToString, HierarchyToString.Length - 2)

    End Function

    '= TaxonString ==============================================================
    Public Function TaxonString(ByVal level As Integer, _
        ByVal taxon As Integer) As String
        '--------------------------------------------------------------------------------
        ' Returns a single string for a taxon
        '--------------------------------------------------------------------------------
        Dim i As Integer
        Dim strChild As String
        '--------------------------------------------------------------------------------
        TaxonString = Space((NLevels - level - 1) * 3) & TaxaIDs(level, taxon) & vbCrLf
        ' Level 0 ends the recursion, so the recursion depth is at most NLevels.
        If level > 0 Then
            For i = 0 To NTaxaInTaxa(level, taxon) - 1
                strChild = TaxonString(level - 1, TaxaInTaxa(level, taxon, i))
                TaxonString = TaxonString & strChild
            Next i
        End If

    End Function

End Class
