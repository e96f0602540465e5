''' <summary>
''' Loads a GENEPOP-format genotype file into per-population arrays and derives allele counts,
''' sample sizes and frequencies from it. ReadGENEPOPFile must run first. It fills the title, locus
''' names, and population and individual IDs. It recodes each locus's raw allele numbers into codes
''' 0 to NAlleles-1 in ascending order and stores missing copies as -1. The read-only properties
''' return references to the internal arrays, and the other methods only read them.
''' AlleleCountsToString and the padded ID properties cache their results in fields that
''' ReadGENEPOPFile clears, so they are rebuilt after each new read.
''' </summary>
Public Class CGENEPOPGenotypes
    Inherits CGenotypeData


    ''' <summary>
    ''' Population names in file order, indexed by population number.
    ''' </summary>
    Private mPopIDs() As String 'starts with POP-0000
    ''' <summary>
    ''' Cache built on first use by PopIDsPadded; Nothing means it has not been built since the last
    ''' read.
    ''' </summary>
    Private mPopIDsPadded() As String

    Private mstrFileName As String

    Private mNPops As Integer
    ''' <summary>
    ''' Number of individual lines under each POP line, indexed by population.
    ''' </summary>
    Private mNIndsPerPop() As Integer

    ''' <summary>
    ''' Indexed by (population, individual). The second dimension is sized to the largest
    ''' population, so slots at or beyond a smaller population's NIndsPerPop stay empty.
    ''' </summary>
    Private mIndIDs(,) As String
    Private mIndIDsPadded(,) As String

    ''' <summary>
    ''' Allele count divided by sample size, indexed by (population, locus, allele code).
    ''' </summary>
    Private mAlleleFrequencies(,,) As Double
    ''' <summary>
    ''' Number of allele copies of each code, indexed by (population, locus, allele code).
    ''' </summary>
    Private mAlleleCounts(,,) As Integer
    ''' <summary>
    ''' Indexed by (population, individual, locus, copy 0 or 1). After a read it holds allele codes,
    ''' with -1 for a missing copy.
    ''' </summary>
    Private mGenotypes(,,,) As Integer

    Private mMaxNIndsPerPop As Integer
    ''' <summary>
    ''' Counts non-missing allele copies per (population, locus), not individuals: ten individuals
    ''' with one fully missing genotype give 18.
    ''' </summary>
    Private mSampleSizes(,) As Integer

    ''' <summary>
    ''' Cached AlleleCountsToString text; the empty string means it must be rebuilt.
    ''' </summary>
    Private mstrAlleleCountsToString As String

#Region "Public Properties"

    Public ReadOnly Property FileName() As String
        Get
            FileName = mstrFileName
        End Get
    End Property

    Public ReadOnly Property NPops() As Integer
        Get
            NPops = mNPops
        End Get
    End Property

    Public ReadOnly Property PopIDs() As String()
        Get
            PopIDs = mPopIDs
        End Get
    End Property

    Public ReadOnly Property Genotypes() As Integer(,,,)
        Get
            Genotypes = mGenotypes
        End Get
    End Property

    Public ReadOnly Property AlleleCounts() As Integer(,,)
        Get
            AlleleCounts = mAlleleCounts
        End Get
    End Property

    Public ReadOnly Property SampleSizes() As Integer(,)
        Get
            SampleSizes = mSampleSizes
        End Get
    End Property

    Public ReadOnly Property AlleleFrequencies() As Double(,,)
        Get
            AlleleFrequencies = mAlleleFrequencies
        End Get
    End Property

    Public ReadOnly Property IndIDs() As String(,)
        Get
            IndIDs = mIndIDs
        End Get
    End Property

    Public ReadOnly Property NIndsPerPop() As Integer()
        Get
            NIndsPerPop = mNIndsPerPop
        End Get
    End Property

    Public ReadOnly Property MaxNIndsPerPop() As Integer
        Get
            MaxNIndsPerPop = mMaxNIndsPerPop
        End Get
    End Property

    Public Function RandomlySelectedAllele(ByVal pop As Integer, ByVal locus As Integer) As Integer
        Dim Ind As Integer
        Dim result As Integer

        ' The loop repeats until a non-missing allele (not -1) is drawn. With no scored allele
        ' copy in the population at this locus, -1 is returned at once.
        If mSampleSizes(pop, locus) = 0 Then Return -1
        Do
            ' The bounds 0 and NIndsPerPop(pop)-1 restrict the draw to this population's
            ' individuals and skip the unused padding slots. The Random01 result is used as the
            ' copy index 0 or 1.
            Ind = RandomNumbers.RandomInteger(0, Me.NIndsPerPop(pop) - 1)
            result = mGenotypes(pop, Ind, locus, RandomNumbers.Random01())
        Loop While result = -1

        Return result

    End Function


#End Region

#Region "Public Functions"


    Public Function ReadGENEPOPFile(Optional ByVal strPath As String = "") As Boolean

        'Purpose:   Reads in the Genepop file
        '           Generates counts of samples sizes, and allele counts, for each pop and locus
        '           Codes the alleles from 0 to NAlleles-1 for each locus

        Dim booOK As Boolean
        Dim PopStartLine As Integer
        Dim strCurrentLine As String
        Dim strAlleles As String
        Dim strIndID As String
        Dim Allele1 As Integer
        Dim Allele2 As Integer
        Dim CurrentLine As String
        Dim strAllLines(0) As String

        Dim Locus As Integer
        Dim Pop As Integer
        Dim tempInteger As Integer
        Dim Ind As Integer

        Dim i As Integer
        Dim PopStartIndex() As Integer

        Dim Line As Integer
        Dim N As Integer
        Dim DefinedAlleles(,) As Boolean

        Dim CodeOfAlleleID() As Integer
        Dim AlleleID As Integer 'Temp variable to store the AlleleID
        Dim AlleleCode As Integer
        Dim SortedIDs() As Integer
        Dim Allele As Integer


        Try

            ' An empty path means the user picks the file. On cancel or failure booOK is False,
            ' and the function returns its default value of False.
            If strPath = "" Then
                Files_ReadArrayFromTextFileSelectedByUser("GENEPOP (*.*)|*.*", strPath, strAllLines, booOK)
                If booOK = False Then
                    Exit Function
                End If
            Else
                If Files_ReadArrayFromFilePath(strPath, strAllLines) = False Then
                    ReadGENEPOPFile = False
                    Exit Function
                End If
            End If

        Catch
            MessageBox.Show("Unable to open file.", "", Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            ReadGENEPOPFile = False
            Exit Function
        End Try

        Try
            ' A failure here only shows a message, and reading goes on.
            mstrFileName = Strings_FileNameFromPath(strPath)
        Catch
            MessageBox.Show("error reading file path: ." & strPath)
        End Try

        ' From here on, line indexes count only non-blank lines. This includes the number shown in
        ' the "Problem at line" message.
        Files_RemoveBlankLinesFromArray(strAllLines)
        N = strAllLines.Length
        If N = 0 Then
            MessageBox.Show("The file seems to be empty.", "", Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            ReadGENEPOPFile = False
            Exit Function
        End If

        Try
            ' The first non-blank line is taken as the title.
            mID = strAllLines(0)
        Catch
            MessageBox.Show("There was an error reading the title.", "", Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            ReadGENEPOPFile = False
            Exit Function
        End Try

        'Find the first pop
        For Line = 0 To N - 1
            ' A line is a population header when its first three characters are POP in any case,
            ' so "Pop", "pop 2" and "POPULATION" all match.
            If UCase(Left(strAllLines(Line), 3)) = "POP" Then
                PopStartLine = Line
                Exit For
            End If
        Next Line
        If PopStartLine = 0 Then
            MessageBox.Show("The first population could not be found; or it was on the very first line of the file.", " ", Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            ReadGENEPOPFile = False
            Exit Function
        End If

        'Check if all loci are on one line
        'If they are, get their names
        'If they are not on one line, then count the number of loci there are, and get their names
        mNLoci = 0
        Try
            ' Example: title, then "Loc1, Loc2 ,Loc3", then POP. This gives PopStartLine 2 and
            ' three names trimmed of spaces and tabs.
            If PopStartLine = 2 Then
                'All loci on one line
                mLocusIDs = strAllLines(1).Split(","c)
                mNLoci = mLocusIDs.Length
                For Locus = 0 To mNLoci - 1
                    mLocusIDs(Locus) = mLocusIDs(Locus).Trim((vbTab & " ").ToCharArray())
                Next Locus
            End If

            ' Example: title, three locus lines, then POP. This gives PopStartLine 4 and mNLoci 3,
            ' with one name per line.
            If PopStartLine > 2 Then
                'Attributes for each loci are on a separate line
                mNLoci = PopStartLine - 1
                ReDim mLocusIDs(mNLoci - 1)
                For Locus = 0 To mNLoci - 1
                    mLocusIDs(Locus) = strAllLines(Locus + 1)
                Next Locus
            End If
        Catch
            MessageBox.Show("Error reading locus names.", " ", Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            ReadGENEPOPFile = False
            Exit Function
        End Try


        ' If POP comes straight after the title, PopStartLine is 1, mNLoci stays 0, and the read
        ' ends here.
        If mNLoci = 0 Then
            MessageBox.Show("No loci were found.", "", Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            ReadGENEPOPFile = False
            Exit Function
        Else
            ReDim mNAlleles(mNLoci - 1)
        End If

        'Count the number of populations, and find the startline for each population
        'Count the number of samples for each population
        ' Counts, maxima and cached texts of an earlier read start again.
        mNPops = 0
        mMaxNIndsPerPop = 0
        mMaxNAlleles = 0
        mIndIDsPadded = Nothing
        mPopIDsPadded = Nothing
        mLocusIDsPadded = Nothing
        mstrAlleleCountsToString = ""
        ' Both arrays have room for 1000 populations. A further POP line makes the indexing throw,
        ' and the Catch below ends the read.
        ReDim PopStartIndex(999)        'maximum number of populations is 1000
        ReDim mNIndsPerPop(999)
        Try
            ' Each POP line opens a new population, and every other line after it counts as one
            ' individual. The loop starts on a POP line, so mNPops is at least 1 before any
            ' individual is counted.
            For Line = PopStartLine To N - 1
                If UCase(Left(strAllLines(Line), 3)) = "POP" Then
                    mNPops = mNPops + 1
                    PopStartIndex(mNPops - 1) = Line
                Else
                    mNIndsPerPop(mNPops - 1) = mNIndsPerPop(mNPops - 1) + 1
                End If
            Next Line
        Catch
            MessageBox.Show("Error counting the number of populations/samples in the file.", "", Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            ReadGENEPOPFile = False
            Exit Function
        End Try

        ' Shrinks both arrays to the number of populations actually found.
        ReDim Preserve PopStartIndex(mNPops - 1)
        ReDim Preserve mNIndsPerPop(mNPops - 1)

        'Get the population names
        ReDim mPopIDs(mNPops - 1)
        If mNPops = 0 Then
            MessageBox.Show("No populations were found.", "Subroutine: Open GENEPOP File", Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
            Exit Function
        End If

        Try

            For Pop = 0 To mNPops - 1
                PopStartLine = PopStartIndex(Pop)
                CurrentLine = strAllLines(PopStartLine)

                ' Example: "POP Lake A:" gives "Lake A". A bare "Pop" takes the ID of the first
                ' individual line instead, or "Pop-n" (1-based) when that line has no ID before
                ' its comma.
                If Len(CurrentLine) > 3 Then
                    strCurrentLine = Right(CurrentLine, Len(CurrentLine) - 3)
                    strCurrentLine = strCurrentLine.Trim((" " & vbTab & vbLf & vbCrLf & vbCr & ":").ToCharArray())
                Else
                    CurrentLine = strAllLines(PopStartLine + 1)
                    If Left(CurrentLine, 1) = "," Then
                        strCurrentLine = "Pop-" & Pop + 1
                    Else
                        Strings_GetNextString(CurrentLine, strCurrentLine, "COMMA", "", "", "", "", "")
                        strCurrentLine = strCurrentLine.Trim((" ," & vbTab & vbCrLf & vbCr).ToCharArray())
                    End If
                End If

                mPopIDs(Pop) = strCurrentLine
            Next Pop
        Catch
            MessageBox.Show("Error reading population names.", "", Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            ReadGENEPOPFile = False
            Exit Function
        End Try


        'Determine the maximum number of samples in each population
        For Pop = 0 To mNPops - 1
            ' mMaxNIndsPerPop sets the second dimension of mIndIDs and mGenotypes.
            If mNIndsPerPop(Pop) > mMaxNIndsPerPop Then mMaxNIndsPerPop = mNIndsPerPop(Pop)
        Next Pop

        ' Both tables use raw allele numbers as column indexes, up to 999. mAlleleIDs is shrunk
        ' once the true maximum allele count is known.
        ReDim DefinedAlleles(mNLoci - 1, 999)
        ReDim mAlleleIDs(mNLoci - 1, 999)
        ReDim mIndIDs(mNPops - 1, mMaxNIndsPerPop - 1)
        ' The last dimension holds the two allele copies of a diploid genotype.
        ReDim mGenotypes(mNPops - 1, mMaxNIndsPerPop - 1, mNLoci - 1, 1)
        For Pop = 0 To mNPops - 1
            For Ind = 0 To mNIndsPerPop(Pop) - 1
                ' Individuals follow their POP line directly, so individual k sits k+1 lines below
                ' it.
                Line = PopStartIndex(Pop) + Ind + 1
                strCurrentLine = strAllLines(Line)

                'Get the IndID
                If Left(strCurrentLine, 1) = "," Then
                    strIndID = "Ind-" & Ind
                    strCurrentLine = strCurrentLine.Trim((" " & vbTab & ",").ToCharArray())
                Else
                    Strings_GetNextString(strCurrentLine, strIndID, "COMMA", "", "", "", "", "")
                End If
                mIndIDs(Pop, Ind) = strIndID

                'Get the alleles
                For Locus = 0 To mNLoci - 1
                    ' Each call takes the next space- or tab-separated token from strCurrentLine
                    ' as the genotype for this locus.
                    Strings_GetNextString(strCurrentLine, strAlleles, "SPACE", "TAB", "", "", "", "")
                    ' The token length fixes the digits per allele: "0412" gives 4 and 12, and
                    ' "098104" gives 98 and 104. Any other length stops the read, which then
                    ' returns False.
                    Select Case Len(strAlleles)
                        Case 4
                            Allele1 = CInt(Left(strAlleles, 2))
                            Allele2 = CInt(Right(strAlleles, 2))
                        Case 6
                            Allele1 = CInt(Left(strAlleles, 3))
                            Allele2 = CInt(Right(strAlleles, 3))
                        Case Else
                            MessageBox.Show("Problem at line " & Line + 1, "Subroutine: OpenGENEPOPFile", Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                            Exit Function
                    End Select

                    ' 0 marks a missing copy. A raw number seen for the first time is appended to
                    ' mAlleleIDs in order of first appearance. It raises mNAlleles, and
                    ' mMaxNAlleles when needed.
                    If Allele1 > 0 Then
                        If DefinedAlleles(Locus, Allele1) = False Then
                            mNAlleles(Locus) = mNAlleles(Locus) + 1
                            If mNAlleles(Locus) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(Locus)
                            DefinedAlleles(Locus, Allele1) = True
                            mAlleleIDs(Locus, mNAlleles(Locus) - 1) = Allele1
                        End If
                    End If

                    ' Same handling for the second copy. A homozygote such as "0404" finds allele
                    ' 4 already defined here, so the allele is added only once.
                    If Allele2 > 0 Then
                        If DefinedAlleles(Locus, Allele2) = False Then
                            mNAlleles(Locus) = mNAlleles(Locus) + 1
                            If mNAlleles(Locus) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(Locus)
                            DefinedAlleles(Locus, Allele2) = True
                            mAlleleIDs(Locus, mNAlleles(Locus) - 1) = Allele2
                        End If
                    End If

                    ' Raw numbers are stored for now; the recoding loop below replaces them with
                    ' codes.
                    mGenotypes(Pop, Ind, Locus, 0) = Allele1
                    mGenotypes(Pop, Ind, Locus, 1) = Allele2
                Next Locus

            Next Ind
        Next Pop

        'Calculate allele counts and sample sizes for each Pop, Locus and Allele
        'Recode the genotypes such that they are contiguous integers from 0 to NAlleles-1
        'Code the missing genotypes as -1
        ReDim mSampleSizes(mNPops - 1, mNLoci - 1)
        ' Sample sizes and counts start at zero for every population and locus, and the loop below
        ' accumulates into them.
        ReDim mAlleleCounts(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
        ' Keeps only as many columns as the locus with the most alleles needs. The entries are
        ' then rewritten in sorted order.
        ReDim Preserve mAlleleIDs(mNLoci - 1, mMaxNAlleles - 1)
        For Locus = 0 To mNLoci - 1
            ' CodeOfAlleleID maps a raw allele ID to its code. For example, alleles 120, 104 and
            ' 132 sort to 104, 120, 132 and get codes 0, 1, 2. It is sized 1000 so any raw ID can
            ' index it.
            ReDim CodeOfAlleleID(999)
            ReDim SortedIDs(mNAlleles(Locus) - 1)

            For i = 0 To mNAlleles(Locus) - 1
                SortedIDs(i) = mAlleleIDs(Locus, i)
            Next i
            ' Sorting makes codes follow ascending raw allele numbers rather than the order in
            ' which alleles first appeared.
            Array.Sort(SortedIDs)

            ' Afterwards, mAlleleIDs(Locus, code) gives the raw allele number for a code.
            ' GenotypesToString and AlleleCountsToString rely on this to print raw numbers.
            For AlleleCode = 0 To mNAlleles(Locus) - 1
                tempInteger = SortedIDs(AlleleCode)
                mAlleleIDs(Locus, AlleleCode) = tempInteger
                CodeOfAlleleID(tempInteger) = AlleleCode
            Next AlleleCode

            For Pop = 0 To mNPops - 1
                For Ind = 0 To mNIndsPerPop(Pop) - 1
                    AlleleID = mGenotypes(Pop, Ind, Locus, 0)
                    ' A raw 0 becomes -1. Each scored copy adds 1 to the sample size and 1 to the
                    ' count of its code.
                    If AlleleID = 0 Then
                        mGenotypes(Pop, Ind, Locus, 0) = -1
                    Else
                        AlleleCode = CodeOfAlleleID(AlleleID)
                        mGenotypes(Pop, Ind, Locus, 0) = AlleleCode
                        mSampleSizes(Pop, Locus) += 1
                        mAlleleCounts(Pop, Locus, AlleleCode) += 1
                    End If

                    ' Same for the second copy, so a homozygote adds 2 to a single count.
                    AlleleID = mGenotypes(Pop, Ind, Locus, 1)
                    If AlleleID = 0 Then
                        mGenotypes(Pop, Ind, Locus, 1) = -1
                    Else
                        AlleleCode = CodeOfAlleleID(AlleleID)
                        mGenotypes(Pop, Ind, Locus, 1) = AlleleCode
                        mSampleSizes(Pop, Locus) += 1
                        mAlleleCounts(Pop, Locus, AlleleCode) += 1
                    End If

                Next Ind
            Next Pop
        Next Locus

        ' Example: counts 3 and 5 with sample size 8 give 0.375 and 0.625. Columns past
        ' NAlleles(Locus) stay 0.
        ReDim mAlleleFrequencies(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
        For Pop = 0 To mNPops - 1
            For Locus = 0 To mNLoci - 1
                For Allele = 0 To mNAlleles(Locus) - 1
                    mAlleleFrequencies(Pop, Locus, Allele) = mAlleleCounts(Pop, Locus, Allele) / mSampleSizes(Pop, Locus)
                Next Allele
            Next Locus
        Next Pop

        ' Reached only after every parsing and counting step has completed.
        ReadGENEPOPFile = True

    End Function

    ''' <summary>
    ''' Builds the text once per read and then returns the cached copy. Each locus block has a
    ''' "Locus:" line and a header row of raw allele numbers right-aligned to width 6. It then has
    ''' one row per population showing its counts under those numbers.
    ''' </summary>
    Public Function AlleleCountsToString() As String

        'Purpose:   Creates a string of allele counts for each locus, and each population
        '           This is to provide for printing of allele counts to a textbox

        Dim Line As String

        If mstrAlleleCountsToString = "" Then

            ' The population-name column is padded to the longest name plus 4 spaces, so the count
            ' columns line up across rows.
            Dim LongestPopNameLength = 0
            For Pop = 0 To mNPops - 1
                If Len(PopIDs(Pop)) > LongestPopNameLength Then
                    LongestPopNameLength = Len(PopIDs(Pop))
                End If
            Next Pop

            Dim Locus As Integer
            Dim Allele As Integer
            Dim tempString As String

            For Locus = 0 To NLoci - 1
                tempString = ""
                tempString = tempString & "Locus: " & mLocusIDs(Locus) & vbCrLf
                ' The blank header cell matches that width, so each allele number sits above its
                ' count column.
                tempString = tempString & " ".PadRight(LongestPopNameLength + 4)
                For Allele = 0 To NAlleles(Locus) - 1
                    tempString = tempString & CStr(AlleleIDs(Locus, Allele)).PadLeft(6)
                Next Allele
                tempString = tempString & vbCrLf

                For Pop = 0 To mNPops - 1
                    tempString = tempString & PopIDs(Pop).PadRight(LongestPopNameLength + 4)
                    For Allele = 0 To NAlleles(Locus) - 1
                        tempString = tempString & CStr(mAlleleCounts(Pop, Locus, Allele)).PadLeft(6)
                    Next Allele
                    tempString = tempString & vbCrLf
                Next Pop

                ' A blank line separates loci, but none follows the last one.
                If Locus < NLoci - 1 Then
                    tempString = tempString & vbCrLf
                End If

                ' Line starts as Nothing, which concatenation treats as an empty string.
                Line = Line & tempString

            Next Locus

            mstrAlleleCountsToString = Line

        End If

        Return mstrAlleleCountsToString

    End Function

    ''' <summary>
    ''' For each population, writes the padded population ID and then one line per individual. Each
    ''' line has the padded individual ID, a tab, and one raw-allele pair per locus, separated by
    ''' tabs.
    ''' </summary>
    Public Function GenotypesToString() As String

        Dim Allele1 As Integer, Allele2 As Integer
        Dim Line As Text.StringBuilder

        Line = New System.Text.StringBuilder

        'Check if data have been entered
        If Genotypes Is Nothing Then
            ' Genotypes is Nothing until a file has been read, so this raises an error before any
            ' output is built.
            Err.Raise(9999)
        End If

        For Pop = 0 To mNPops - 1
            Line.Append(PopIDsPadded(Pop) & vbCrLf)
            For Ind = 0 To mNIndsPerPop(Pop) - 1
                Line.Append(IndIDsPadded(Pop, Ind) & vbTab)
                For Locus = 0 To mNLoci - 1
                    Allele1 = Genotypes(Pop, Ind, Locus, 0)
                    Allele2 = Genotypes(Pop, Ind, Locus, 1)
                    ' Missing copies print as "???". Example: codes 0 and 2 with raw IDs 98, 102
                    ' and 110 print " 98/110". The first allele is left-padded and the second
                    ' right-padded, which keeps the "/" aligned for numbers up to three digits.
                    If Allele1 = -1 Then
                        Line.Append("???")
                    Else
                        Line.Append(CStr(mAlleleIDs(Locus, Allele1)).PadLeft(3))
                    End If

                    Line.Append("/")
                    If Allele2 = -1 Then
                        Line.Append("???")
                    Else
                        Line.Append(CStr(mAlleleIDs(Locus, Allele2)).PadRight(3))
                    End If

                    If Locus < mNLoci - 1 Then Line.Append(vbTab)
                Next Locus

                ' No line break follows the last individual. The two breaks below end that line
                ' and then leave one blank line before the next population.
                If Ind < NIndsPerPop(Pop) - 1 Then Line.Append(vbCrLf)
            Next Ind

            Line.Append(vbCrLf & vbCrLf)
        Next Pop

        Return Line.ToString

    End Function
#End Region

#Region "Padded ID Properties"

    ''' <summary>
    ''' Built on first use after a read. Every ID is padded with trailing spaces to the longest ID
    ''' across all populations, so the tab-separated columns in GenotypesToString line up.
    ''' </summary>
    Public ReadOnly Property IndIDsPadded() As String(,)
        Get
            Dim MaxLenIndID As Integer
            Dim Pop As Integer
            Dim Ind As Integer

            If mIndIDsPadded Is Nothing Then
                ' Sized like mIndIDs; slots beyond a population's NIndsPerPop stay empty.
                ReDim mIndIDsPadded(mNPops - 1, mMaxNIndsPerPop - 1)
                For Pop = 0 To mNPops - 1
                    For Ind = 0 To mNIndsPerPop(Pop) - 1
                        If Len(mIndIDs(Pop, Ind)) > MaxLenIndID Then
                            MaxLenIndID = Len(mIndIDs(Pop, Ind))
                        End If
                    Next Ind
                Next Pop

                For Pop = 0 To mNPops - 1
                    For Ind = 0 To mNIndsPerPop(Pop) - 1
                        mIndIDsPadded(Pop, Ind) = mIndIDs(Pop, Ind).PadRight(MaxLenIndID)
                    Next Ind
                Next Pop
            End If

            Return mIndIDsPadded
        End Get
    End Property

    Public ReadOnly Property PopIDsPadded() As String()
        Get
            'This property returns the PopIDs padded with trailing spaces to the length of the longest PopID
            Dim MaxLenPopID As Integer
            Dim Pop As Integer

            ' Same lazy cache as IndIDsPadded; ReadGENEPOPFile resets it to Nothing so it is
            ' rebuilt for the new names.
            If mPopIDsPadded Is Nothing Then
                ReDim mPopIDsPadded(mNPops - 1)
                For Pop = 0 To mNPops - 1
                    If Len(mPopIDs(Pop)) > MaxLenPopID Then
                        MaxLenPopID = Len(mPopIDs(Pop))
                    End If
                Next Pop

                For Pop = 0 To mNPops - 1
                    mPopIDsPadded(Pop) = mPopIDs(Pop).PadRight(MaxLenPopID)
                Next Pop
            End If

            Return mPopIDsPadded
        End Get
    End Property
#End Region


End Class
