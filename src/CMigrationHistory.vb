''' <summary>
''' Holds one migration and evolutionary history: the number of loci, the number of sampled
''' populations, the genes sampled and the effective size of each population, a mutation rate and
''' model name, and a square migration matrix M indexed by source and target population. One of the
''' four MakeMigEvoHist builders, or the file reader, fills every field in a single call, so
''' whichever runs last replaces the whole history. The builders give every population the same
''' sample size and Ne and differ only in the pattern they write into M. The reader takes all
''' values, including a per-population Ne and an explicit M, from keyed lines of a text file.
''' </summary>
Public Class CMigrationHistory
    Public ID As String
    Public NLoci As Int32
    Public NSamples As Int32
    ''' <summary>
    ''' One entry per population, indexed 0 to NSamples - 1, like Ne and both dimensions of M.
    ''' </summary>
    Public NGenesPerSample() As Int32
    Public u As Double
    Public Ne() As Int32
    Public MutationModel As String
    Public M(,) As Double

    '***********************************************************************
    Public Sub MakeMigEvoHist_IslandModel(ByVal mmNLoci As Int32, ByVal mmNGenesPerSample As Int32, ByVal mmNPops As Int32, ByVal mmNe As Int32, _
        ByVal mmM As Double, ByVal mmU As Double, ByVal mmMutationModel As String)

        Dim Ipop As Int32
        Dim Jpop As Int32

        NLoci = mmNLoci
        NSamples = mmNPops
        u = mmU
        MutationModel = mmMutationModel

        ReDim NGenesPerSample(0 To mmNPops - 1)
        ReDim Ne(0 To mmNPops - 1)
        For Ipop = 0 To mmNPops - 1
            NGenesPerSample(Ipop) = mmNGenesPerSample
            Ne(Ipop) = mmNe
        Next

        ' ReDim clears M to zeros, so any pair not set below keeps a rate of 0.
        ReDim M(0 To mmNPops - 1, 0 To mmNPops - 1)
        For Ipop = 0 To mmNPops - 1
            For Jpop = 0 To mmNPops - 1
                ' Migration is split evenly over the other populations. For example, 4 populations
                ' with mmM = 0.3 give 0.1 off the diagonal and 0.9 on it.
                If (Jpop <> Ipop) Then M(Ipop, Jpop) = mmM / (mmNPops - 1)
                If (Jpop = Ipop) Then M(Ipop, Jpop) = 1 - mmM / (mmNPops - 1)
            Next Jpop
        Next Ipop
    End Sub
    '***********************************************************************
    Public Sub MakeMigEvoHist_GridSteppingStones(ByVal mmNLoci As Int32, ByVal mmNGenesPerSample As Int32, ByVal mmNPops As Int32, _
        ByVal mmNe As Int32, ByVal mmM As Double, ByVal mmU As Double, ByVal mmMutationModel As String)

        Dim Ipop As Int32
        Dim NRows As Int32

        ' Populations are laid out on a square grid, so the count must be a perfect square such as
        ' 9 or 16. Any other count raises error 9999 before any field is changed.
        If (Math.Sqrt(mmNPops) <> Int(Math.Sqrt(mmNPops))) Then Err.Raise(9999)
        NRows = Math.Sqrt(mmNPops)
        NLoci = mmNLoci
        NSamples = mmNPops
        u = mmU
        MutationModel = mmMutationModel

        ReDim NGenesPerSample(0 To mmNPops - 1)
        ReDim Ne(0 To mmNPops - 1)
        For Ipop = 0 To mmNPops - 1
            NGenesPerSample(Ipop) = mmNGenesPerSample
            Ne(Ipop) = mmNe
        Next Ipop

        ReDim M(0 To mmNPops - 1, 0 To mmNPops - 1)
        ' Populations are numbered row by row, with NRows per row. For 9 populations, population 3
        ' (row 1, column 0) gets mmM toward 4, 0 and 6 but not toward 2, because 3 Mod 3 = 0 marks
        ' a left edge. The diagonal stays 0.
        For Ipop = 0 To mmNPops - 1
            If (Ipop - 1) >= 0 And (Ipop Mod NRows) <> 0 Then M(Ipop, Ipop - 1) = mmM
            If (Ipop + 1) <= (mmNPops - 1) And (Ipop Mod NRows) <> (NRows - 1) Then M(Ipop, Ipop + 1) = mmM
            If (Ipop - NRows) >= 0 Then M(Ipop, Ipop - NRows) = mmM
            If (Ipop + NRows) <= (mmNPops - 1) Then M(Ipop, Ipop + NRows) = mmM
        Next Ipop
    End Sub


    '*******************************************************************************
    Public Sub MakeMigEvoHist_ArbitraryMigrationMatrix(ByVal mmNLoci As Int32, ByVal mmNGenesPerSample As Int32, ByVal mmNPops As Int32, ByVal mmNe As Int32, ByVal mmM(,) As Double, ByVal mmU As Double, ByVal mmMutationModel As String)
        Dim Jpop As Int32
        Dim Ipop As Int32

        NLoci = mmNLoci
        NSamples = mmNPops
        u = mmU
        MutationModel = mmMutationModel

        ReDim NGenesPerSample(0 To mmNPops - 1)
        ReDim Ne(0 To mmNPops - 1)
        For Ipop = 0 To mmNPops - 1
            NGenesPerSample(Ipop) = mmNGenesPerSample
            Ne(Ipop) = mmNe
        Next Ipop

        ReDim M(0 To mmNPops - 1, 0 To mmNPops - 1)
        For Ipop = 0 To mmNPops - 1
            For Jpop = 0 To mmNPops - 1
                ' The caller's matrix must cover at least 0 to mmNPops - 1 in both dimensions, or
                ' this copy goes out of range.
                M(Ipop, Jpop) = mmM(Ipop, Jpop)
            Next Jpop
        Next Ipop
    End Sub
    '*******************************************************************************
    Public Sub MakeMigEvoHist_LinearSteppingStones(ByVal mmNLoci As Int32, ByVal mmNGenesPerSample As Int32, ByVal mmNPops As Int32, ByVal mmNe As Int32, ByVal mmM As Double, ByVal mmU As Double, ByVal mmMutationModel As String)
        Dim Ipop As Int32
        NLoci = mmNLoci
        NSamples = mmNPops
        u = mmU
        MutationModel = mmMutationModel

        ReDim NGenesPerSample(0 To mmNPops - 1)
        ReDim Ne(0 To mmNPops - 1)
        For Ipop = 0 To mmNPops - 1
            NGenesPerSample(Ipop) = mmNGenesPerSample
            Ne(Ipop) = mmNe
        Next Ipop

        ReDim M(0 To mmNPops - 1, 0 To mmNPops - 1)
        ' A chain: each population exchanges mmM with its neighbours only, so the two ends have
        ' one neighbour each and every other pair, including the diagonal, stays 0.
        For Ipop = 0 To mmNPops - 1

            If (Ipop > 0) Then M(Ipop, Ipop - 1) = mmM

            If (Ipop < (mmNPops - 1)) Then M(Ipop, Ipop + 1) = mmM

        Next Ipop
    End Sub

    '*******************************************************************************
    Public Function ReadMigrationEvolutionaryHistoryFromFile(Optional ByVal strPath As String = "") As Boolean
        'This funtion reads a file containing the Migration-Evolutionary History (History).
        Dim bSuccess As Boolean
        Dim strFileLines() As String
        ' Set only by the user-selection path, to tell whether a file was actually chosen and
        ' read.
        Dim bReadSubroutineWorked As Boolean
        Dim i As Int32
        Dim j As Int32
        Dim strTemp As String
        Dim strTemp2 As String
        Dim dumTemp As String
        Dim s As String
        Dim v As String
        Dim NumSamples As Int32

        ' An empty path lets the user pick the file. If nothing is read, the function jumps to the
        ' end and returns False.
        If (strPath = "") Then
            FileProcedures.Files_ReadArrayFromTextFileSelectedByUser("Evolutionary History (*.*)|*.*", _
                strPath, strFileLines, bReadSubroutineWorked)
            If (Not bReadSubroutineWorked) Then GoTo skipReadMigrationEvolutionaryHistoryFromFile
        Else
            FileProcedures.Files_ReadArrayFromFilePath(strPath, strFileLines)
        End If

        '==========================ID==============================
        strTemp = "ID="
        dumTemp = ArrayProcedures.Arrays_StringFromArrayBeginningWith(strFileLines, strTemp)
        strTemp2 = Strings.Strings_StringAfterString(dumTemp, "=", False)
        ID = strTemp2

        '============================Get #NumSamples ===================================
        strTemp = "NUMBER OF SAMPLES="
        dumTemp = ArrayProcedures.Arrays_StringFromArrayBeginningWith(strFileLines, strTemp)
        strTemp2 = Strings.Strings_StringAfterString(dumTemp, "=", False)
        ' A missing or zero count stops the read with a message, since every array below is sized
        ' from it.
        NumSamples = CLng(strTemp2)
        If (NumSamples = 0) Then
            MessageBox.Show("Unable to identify how many samples to simulate." & " " & _
                "The EVH file must have a line beginning: 'NUMBER OF SAMPLES='", " ", _
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            GoTo skipReadMigrationEvolutionaryHistoryFromFile
        End If
        NSamples = NumSamples


        '=========================Get NLociSimulated =======================
        i = ArrayProcedures.Arrays_IndexOfStringBeginningWithString(strFileLines, "NUMBER OF LOCI=")
        dumTemp = strFileLines(i)
        strTemp2 = Strings.Strings_StringAfterString(dumTemp, "=", False)
        NLoci = CLng(strTemp2)

        '=========================Get MutationModel =======================
        i = ArrayProcedures.Arrays_IndexOfStringBeginningWithString(strFileLines, "MUTATION MODEL=")
        dumTemp = strFileLines(i)
        strTemp2 = Strings.Strings_StringAfterString(dumTemp, "MUTATION MODEL=", False)
        s = strTemp2
        ' Only IAM and K_IAM are accepted; any other text stops the read and returns False.
        Select Case s
            Case "IAM"
            Case "K_IAM"
            Case Else
                MsgBox("Can't decide what the mutational model is." & " " & _
                    "Available choices are: IAM,  K_IAM")
                bSuccess = False
                GoTo skipReadMigrationEvolutionaryHistoryFromFile
        End Select
        MutationModel = s

        '=========================Get Mutation Rate =======================
        i = ArrayProcedures.Arrays_IndexOfStringBeginningWithString(strFileLines, "MUTATION RATE=")
        dumTemp = strFileLines(i)
        ' strTemp2 still holds the model name read above, which picks the format. For IAM the line
        ' must look like MUTATION RATE=10^-4, giving u = 10^-4 = 0.0001. For K_IAM the value is a
        ' plain number, as in MUTATION RATE=0.0005.
        Select Case True
            Case Not (strTemp2 = "K_IAM") And Not (strTemp2 = "K_SSM")
                If (Not (Left(dumTemp, 18) = "MUTATION RATE=10^-")) Then Err.Raise(9999)
                dumTemp = Mid(dumTemp, 19, Len(dumTemp) - 18)
                u = 10 ^ -CDbl(dumTemp)
            Case Else
                ' Under K_IAM a line ending in the exponent form without a number raises error
                ' 9999.
                If (Right(dumTemp, 4) = "10^-") Then Err.Raise(9999)
                dumTemp = Strings.Strings_StringAfterString(dumTemp, "MUTATION RATE=", False)
                u = CDbl(dumTemp)
        End Select

        '=========================Get NumGenes Per Sample =======================
        ReDim NGenesPerSample(0 To NumSamples - 1)
        strTemp = "NUMBER OF GENES SAMPLED="
        i = ArrayProcedures.Arrays_IndexOfStringBeginningWithString(strFileLines, strTemp)
        dumTemp = strFileLines(i)
        strTemp2 = Strings.Strings_StringAfterString(dumTemp, "=", False)
        ' The gene counts are one comma-separated list in population order. Only the first
        ' NumSamples entries are used, and a shorter list fails on the index.
        Dim strArray() As String = Strings.Strings_SplitStringIntoArray(strTemp2, ","c, ","c, ChrW(0), ChrW(0), ChrW(0), ChrW(0))
        For j = 0 To NumSamples - 1
            NGenesPerSample(j) = CInt(strArray(j))
        Next

        '=========================Get Effective Population Size Info =======================
        'Get NE
        ReDim Ne(0 To NSamples - 1)
        strTemp = "BEGIN Ne"
        ' The Ne block starts on the line after BEGIN Ne and takes one line per population. Each
        ' line's first token is read into strTemp2 and not used; the second is that population's
        ' Ne.
        i = ArrayProcedures.Arrays_IndexOfStringBeginningWithString(strFileLines, strTemp)
        For j = 0 To NSamples - 1
            i = i + 1
            dumTemp = strFileLines(i)
            Strings.Strings_GetNextString(dumTemp, strTemp2, "TAB", "SPACE", "", "", "", "")
            Strings.Strings_GetNextString(dumTemp, v, "TAB", "SPACE", "", "", "", "")
            Ne(j) = CInt(v)
        Next j

        '=========================Get Migration Matrix =======================
        ReDim M(0 To NSamples - 1, 0 To NSamples - 1)
        ' Locates the BEGIN M header. The rows below are read from the lines that follow it, in
        ' population order.
        i = ArrayProcedures.Arrays_IndexOfStringBeginningWithString(strFileLines, "BEGIN M")
        ' Laid out like the Ne block: each line covers one sample, its label first, then its
        ' rates M(j, 0) to M(j, NSamples - 1).
        For j = 0 To NSamples - 1
            i = i + 1
            dumTemp = strFileLines(i)
            Strings.Strings_GetNextString(dumTemp, strTemp2, "TAB", "SPACE", "", "", "", "")
            For k As Int32 = 0 To NSamples - 1
                Strings.Strings_GetNextString(dumTemp, v, "TAB", "SPACE", "", "", "", "")
                M(j, k) = CDbl(v)
            Next k
        Next j
        ' bSuccess starts False, so every jump to the label below returns False. Only a read that
        ' reaches this line returns True.
        bSuccess = True
skipReadMigrationEvolutionaryHistoryFromFile:
        ReadMigrationEvolutionaryHistoryFromFile = bSuccess
    End Function

End Class
