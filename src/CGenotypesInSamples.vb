''' <summary>
''' Holds one genotype data set of several populations typed at several loci, loaded from a file
''' parsed by CGENEPOPGenotypes or produced by CGenotypesCoalescent, and derives summary statistics
''' and text tables from it. Genotypes are allele indices stored by population, individual, locus
''' and gene copy, with -1 marking a missing copy; each index points into the locus's list of
''' integer allele labels. Each loader copies the source's arrays into the protected fields after
''' ClearDerivedValues has dropped the lazily cached values (Hexp, complete-genotype counts, missing
''' flags, column widths), so the next read of those properties rebuilds them from the new data. The
''' statistics read the frequency, sample-size and genotype arrays together, so those must describe
''' the same data; CalculateCountsFrequenciesSampleSizes rebuilds counts, frequencies and sample
''' sizes from the genotypes. The string builders pad their columns to the cached maximum ID widths.
''' </summary>
Public Class CGenotypesInSamples

    '=====================
    protected mTitle As String
    ''' <summary>
    ''' One ID per population, indexed 0 to mNPops - 1, in the same order as the first index of
    ''' every per-population array.
    ''' </summary>
    protected mPopIDs() As String
    protected mID As String
    protected mFileName As String
    protected mNPops As Integer
    protected mNLoci As Integer
    protected mLocusIDs() As String
    'When sampling, the number of individuals at each site might differ - 
    'so NIndsPerPop is an array: for each population
    protected mNIndsPerPop() As Integer
    ''' <summary>
    ''' Rectangular storage, so populations with fewer individuals leave trailing cells that the
    ''' loops here never read, because they stop at mNIndsPerPop(i) - 1.
    ''' </summary>
    protected mIndIDs(,) As String
    'IndIDs(i, j) is the j'th individual in the i'th population
    protected mNAlleles() As Integer
    'Again, the number of alleles may not be consistent across each site so 
    'AlleleIDs(,) is treated like a jagged array
    protected mAlleleIDs(,) As Integer

    'Allele frequencies and allele counts as a 3D rectangualar array
    'NPopulations by NLoci by NAlleles
    protected mAlleleFrequencies(,,) As Double
    ''' <summary>
    ''' Sized by MaxNAlleles in the third dimension; cells past NAlleles(locus) are never
    ''' incremented and stay zero.
    ''' </summary>
    protected mAlleleCounts(,,) As Integer

    ''' <summary>
    ''' Indexed (population, individual, locus, copy), with copy 0 or 1. Each value is an allele
    ''' index into mAlleleIDs(locus, ·), or -1 when that gene copy is missing.
    ''' </summary>
    protected mGenotypes(,,,) As Integer
    protected mMaxNIndsPerPop As Integer

    'This is the number of genotypes per population and locus - which might vary
    'if there are missing data
    'This is just useful internal data
    Private mNGenotypesPopLocus(,) As Integer
    ''' <summary>
    ''' Zero means not yet measured. ClearDerivedValues resets it so that the next read rescans the
    ''' IDs.
    ''' </summary>
    Private mLocusIDsMaxLength As Integer
    Private mMaxLengthPopID As Integer


    Private mIndIDsMaxLength As Integer
    protected mAlleleIDsMaxLength As Integer
    protected mMaxNAlleles As Integer
    '======================
    protected mSampleSizes(,) As Integer
    ''' <summary>
    ''' Allele counts summed over all populations, indexed (locus, allele).
    ''' </summary>
    Private mAlleleCountsGlobal(,) As Integer
    Private mstrAlleleCountsToString As String
    Private mstrAlleleFreqsToString As String
    Private mstrGenotypesToString As String
    ''' <summary>
    ''' Cache for the Hexp property. It is Nothing until first read and after each new load.
    ''' </summary>
    Private mHexp(,) As Double
    'Flags for calculating sample sizes.
    'These flags indicate whether the 'parent' object has recalculated the statistic.
    protected mblnCalculatedSampleSizes As Boolean
    'If true, a 'child object' MUST calculate the statistic to be sure that it is synchronized to the 'parent' object
    protected mblnCalculatedAlleleFrequencies As Boolean
    ''' <summary>
    ''' AlleleCountsGlobal rebuilds its table on every read while this flag is False.
    ''' </summary>
    protected mblnCalculatedAlleleCountsGlobal As Boolean

    ''' <summary>
    ''' Cache for DataMissing, indexed (population, locus). It is Nothing until first read and after
    ''' each new load.
    ''' </summary>
    protected mDataMissing(,) As Boolean

    '========================

    Public ReadOnly Property FileName() As String
        Get
            FileName = mFileName
        End Get
    End Property

    ''' <summary>
    ''' Returns the array reference itself, so a caller that writes into it changes this object's
    ''' frequencies.
    ''' </summary>
    Public ReadOnly Property AlleleFrequencies() As Double(,,)
        Get
            AlleleFrequencies = mAlleleFrequencies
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

    Public ReadOnly Property DataMissing() As Boolean(,)
        Get
            Dim i, j As Integer
            ' Missing means no gene copies at all for that population and locus. Computed once on
            ' first access for each data set.
            If mDataMissing Is Nothing Then
                ReDim mDataMissing(mNPops - 1, mNLoci - 1)
                For i = 0 To mNPops - 1
                    For j = 0 To mNLoci - 1
                        ' Sample sizes count gene copies, so a population where one individual has
                        ' only one typed copy at the locus is not flagged as missing.
                        If mSampleSizes(i, j) > 0 Then
                            mDataMissing(i, j) = False
                        Else
                            mDataMissing(i, j) = True
                        End If
                    Next
                Next
            End If
            Return mDataMissing
        End Get
    End Property


    ''' <summary>
    ''' Declared without a type, so callers receive the (population, individual) string array as
    ''' Object.
    ''' </summary>
    Public ReadOnly Property IndIDs()
        Get
            Return mIndIDs
        End Get
    End Property
    ''' <summary>
    ''' Widest individual ID over the used cells only. A zero result is not cached, so if every ID
    ''' is empty the scan repeats on each read.
    ''' </summary>
    Public ReadOnly Property IndIDsMaxLength() As Integer
        Get
            Dim i, j As Integer
            If mIndIDsMaxLength = 0 Then
                For i = 0 To mNPops - 1
                    For j = 0 To mNIndsPerPop(i) - 1
                        If mIndIDs(i, j).Length > mIndIDsMaxLength Then
                            mIndIDsMaxLength = mIndIDs(i, j).Length
                        End If
                    Next
                Next

            End If
            Return mIndIDsMaxLength
        End Get
    End Property

    Public ReadOnly Property AlleleCountsToString() As String
        Get
            AlleleCountsToString = mstrAlleleCountsToString
        End Get
    End Property
    ''' <summary>
    ''' Writes one block per population: the population ID, then one row per individual with its ID
    ''' padded to the widest, then one tab-separated cell per locus. Each cell is the first allele
    ''' label right-aligned in 3 characters, a slash, and the second left-aligned in 3. For example,
    ''' labels 12 and 104 give " 12/104". Raises an error when no genotypes are loaded.
    ''' </summary>
    Public Function GenotypesToString() As String
        Dim A, B As Integer
        Dim strOutput As New Text.StringBuilder
        Dim i, j, k As Integer
        If Me.Genotypes Is Nothing Then Err.Raise(9999)

        For i = 0 To mNPops - 1
            strOutput.Append(Me.PopIDs(i) & vbCrLf)
            For j = 0 To mNIndsPerPop(i) - 1
                strOutput.Append(mIndIDs(i, j).PadRight(Me.IndIDsMaxLength) & vbTab)
                For k = 0 To mNLoci - 1
                    A = Me.Genotypes(i, j, k, 0)
                    B = Me.Genotypes(i, j, k, 1)
                    ' A cell with either copy missing becomes 7 spaces, the same width as a filled
                    ' 3 + 1 + 3 cell, so columns stay aligned.
                    If A = -1 Or B = -1 Then
                        strOutput.Append(Space(7))
                    Else
                        strOutput.Append(Me.AlleleIDs(k, A).ToString.PadLeft(3))
                        strOutput.Append("/")
                        strOutput.Append(Me.AlleleIDs(k, B).ToString.PadRight(3))
                    End If
                    If k < mNLoci - 1 Then
                        strOutput.Append(vbTab)
                    End If
                Next
                ' There is no newline after the last individual; the double newline that follows
                ' ends the population block with one blank line.
                If j < Me.NIndsPerPop(i) - 1 Then
                    strOutput.Append(vbCrLf)
                End If
            Next
            strOutput.Append(vbCrLf & vbCrLf)
        Next
        GenotypesToString = strOutput.ToString
    End Function

    Public ReadOnly Property AlleleCountsGlobal() As Integer(,)
        Get
            Dim i, j, k As Integer
            ' ReDim supplies a zeroed array each time, so the sums below start fresh rather than
            ' adding to an earlier result.
            If mAlleleCountsGlobal Is Nothing Or Not mblnCalculatedAlleleCountsGlobal Then
                ReDim mAlleleCountsGlobal(Me.NLoci - 1, Me.MaxNAlleles - 1)
                For i = 0 To Me.NPops - 1
                    For j = 0 To Me.NLoci - 1
                        ' Only real alleles of each locus are summed. Cells from NAlleles(j) up to
                        ' MaxNAlleles - 1 stay zero.
                        For k = 0 To Me.NAlleles(j) - 1
                            mAlleleCountsGlobal(j, k) = mAlleleCountsGlobal(j, k) + mAlleleCounts(i, j, k)
                        Next
                    Next
                Next
            End If
            AlleleCountsGlobal = mAlleleCountsGlobal
        End Get

    End Property
    ''' <summary>
    ''' Declared without a type, so the width comes back as Object. Reading LocusIDs here makes sure
    ''' default locus names exist before they are measured.
    ''' </summary>
    Public ReadOnly Property LocusIDsMaxLength()
        Get
            Dim i As Integer
            If mLocusIDsMaxLength = 0 Then
                For i = 0 To Me.NLoci - 1
                    If LocusIDs(i).Length > mLocusIDsMaxLength Then mLocusIDsMaxLength = LocusIDs(i).Length
                Next
            End If
            ' The floor of 5 lets the "Locus" header of AlleleListToString fit the column. For
            ' example, IDs "A1" and "B22" scan to 3, which is then raised to 5.
            If mLocusIDsMaxLength < "Locus".Length Then mLocusIDsMaxLength = "Locus".Length
            Return mLocusIDsMaxLength
        End Get
    End Property

    ''' <summary>
    ''' Widest decimal text of any allele label over all loci; labels 7 and 120, for example, give
    ''' 3. Declared without a type, so it returns Object.
    ''' </summary>
    Public ReadOnly Property AlleleIDsMaxLength()
        Get
            Dim A, i, j As Integer
            If mAlleleIDsMaxLength = 0 Then
                For i = 0 To Me.NLoci - 1
                    For j = 0 To mNAlleles(i) - 1
                        ' The loop stops at mNAlleles(i) - 1, so unused cells of the rectangular
                        ' label array are not measured.
                        A = CStr(mAlleleIDs(i, j)).Length
                        If A > mAlleleIDsMaxLength Then
                            mAlleleIDsMaxLength = A
                        End If
                    Next
                Next
            End If
            Return mAlleleIDsMaxLength
        End Get
    End Property

    ''' <summary>
    ''' Widest population ID, cached once found. Any value below 1 triggers a rescan.
    ''' </summary>
    Public ReadOnly Property PopIDsMaxLength() As Integer
        Get
            Dim i As Integer
            If mMaxLengthPopID < 1 Then
                For i = 0 To Me.NPops - 1
                    If mPopIDs(i).Length > mMaxLengthPopID Then
                        mMaxLengthPopID = mPopIDs(i).Length
                    End If
                Next
            End If
            PopIDsMaxLength = mMaxLengthPopID
        End Get
    End Property

    ' Properties
    '------------------
    Public ReadOnly Property ID() As String
        Get
            Return mID
        End Get
    End Property

    Public ReadOnly Property PopIDs() As String()
        Get
            Return mPopIDs
        End Get
    End Property

    ''' <summary>
    ''' When the loaded data supplied no locus names, this builds "Locus1" to "LocusN" once and
    ''' keeps them, so later reads and the width calculation see the same names.
    ''' </summary>
    Public ReadOnly Property LocusIDs() As String()
        Get
            Dim i As Integer
            If mLocusIDs Is Nothing Then
                'Note: No locusIDs specified in GENEPOP file. So create them.
                ReDim mLocusIDs(Me.NLoci - 1)
                For i = 0 To Me.NLoci - 1
                    mLocusIDs(i) = "Locus" & (i + 1)
                Next
            End If
            Return mLocusIDs
        End Get
    End Property

    Public ReadOnly Property Genotypes() As Integer(,,,)
        Get
            Return mGenotypes
        End Get
    End Property

    Public ReadOnly Property NIndsPerPop() As Integer()
        Get
            Return mNIndsPerPop
        End Get
    End Property

    Public ReadOnly Property AlleleIDs() As Integer(,)
        Get
            Return mAlleleIDs
        End Get
    End Property

    Public ReadOnly Property MaxNAlleles() As Integer
        Get
            Return mMaxNAlleles
        End Get
    End Property

    Public ReadOnly Property NAlleles() As Integer()
        Get
            Return mNAlleles
        End Get
    End Property

    Public ReadOnly Property NLoci() As Integer
        Get
            Return mNLoci
        End Get
    End Property

    Public ReadOnly Property NPops() As Integer
        Get
            Return mNPops
        End Get
    End Property

    Public ReadOnly Property NGenotypesPopLocus() As Integer(,)
        Get
            Dim A, B, i, j, k As Integer
            ' This counts individuals with both alleles present, unlike mSampleSizes, which counts
            ' gene copies. It is built once for each data set read or simulated.
            If mNGenotypesPopLocus Is Nothing Then

                ' Each cell counts individuals, so with 10 complete genotypes the value is 10,
                ' while mSampleSizes holds 20 gene copies for the same cell. An individual typed
                ' (3, -1) adds nothing here.
                ReDim mNGenotypesPopLocus(mNPops - 1, mNLoci - 1)
                For i = 0 To mNPops - 1
                    For j = 0 To Me.mNIndsPerPop(i) - 1
                        For k = 0 To mNLoci - 1
                            A = mGenotypes(i, j, k, 0)
                            B = mGenotypes(i, j, k, 1)
                            If A <> -1 Then
                                If B <> -1 Then
                                    mNGenotypesPopLocus(i, k) += 1
                                End If
                            End If
                        Next
                    Next
                Next
            End If

            Return mNGenotypesPopLocus
        End Get
    End Property




    ''' <summary>
    ''' Returns False and leaves the current data unchanged when the parser fails. On success it
    ''' takes every array from the parser.
    ''' </summary>
    Public Function ReadGENEPOPFile(ByVal strpath As String) As Boolean
        Dim GP As CGENEPOPGenotypes


        GP = New CGENEPOPGenotypes
        If Not GP.ReadGENEPOPFile(strpath) Then
            ReadGENEPOPFile = False
        Else
            ' The cached values must be cleared before the assignments below, because
            ' ClearDerivedValues blanks mstrAlleleCountsToString, which is then set from the
            ' parser.
            ClearDerivedValues()
            With Me
                ' These fields take the parser's arrays as they are.
                .mID = GP.ID
                .mFileName = strpath
                .mNLoci = GP.NLoci
                .mLocusIDs = GP.LocusIDs
                .mNPops = GP.NPops
                .mPopIDs = GP.PopIDs
                .mNAlleles = GP.NAlleles
                .mGenotypes = GP.Genotypes
                .mAlleleCounts = GP.AlleleCounts
                .mstrAlleleCountsToString = GP.AlleleCountsToString()
                .mstrGenotypesToString = GP.GenotypesToString()
                .mAlleleFrequencies = GP.AlleleFrequencies
                .mAlleleIDs = GP.AlleleIDs
                .mMaxNAlleles = GP.MaxNAlleles
                .mIndIDs = GP.IndIDs
                .mMaxNIndsPerPop = GP.MaxNIndsPerPop
                .mNIndsPerPop = GP.NIndsPerPop
                .mSampleSizes = GP.SampleSizes
            End With
            ReadGENEPOPFile = True
        End If


    End Function

    ''' <summary>
    ''' Always returns True. mID, mFileName and the stored text of counts and genotypes are not
    ''' assigned here, so ID and FileName keep the values from the previous load and
    ''' AlleleCountsToString returns an empty string.
    ''' </summary>
    Public Function SimulateCoalescentData_Isolation(ByVal IsoHist As CIsolationHistory) As Boolean
        Dim GenCo As New CGenotypesCoalescent

        GenCo.SimulateIsolationData(IsoHist)
        ' Clearing happens after the simulation and before the new arrays are taken, so no cached
        ' value from the previous data set outlives the swap.
        ClearDerivedValues()

        With Me
            .mNLoci = GenCo.NLoci
            .mLocusIDs = GenCo.LocusNames()
            .mNPops = GenCo.NPops
            .mPopIDs = GenCo.PopIDs()
            .mNAlleles = GenCo.NAlleles
            .mGenotypes = GenCo.Genotypes
            .mAlleleCounts = GenCo.AlleleCounts
            .mAlleleFrequencies = GenCo.AlleleFrequencies
            .mAlleleIDs = GenCo.AlleleIDs()
            .mMaxNAlleles = GenCo.MaxNAlleles
            .mIndIDs = GenCo.IndIDs()
            .mMaxNIndsPerPop = GenCo.MaxNIndsPerPop
            .mNIndsPerPop = GenCo.NIndsPerPop
            .mSampleSizes = GenCo.SampleSizes
        End With
        Return True

    End Function


    ''' <summary>
    ''' Same flow as the isolation simulation, but driven by a migration history. It also always
    ''' returns True and leaves ID and FileName unchanged.
    ''' </summary>
    Public Function SimulateCoalescentData_Migration(ByVal MigHist As CMigrationHistory) As Boolean
        Dim GenCo As New CGenotypesCoalescent

        GenCo.SimulateMigrationData(MigHist)
        ClearDerivedValues()

        With Me
            .mNLoci = GenCo.NLoci
            .mLocusIDs = GenCo.LocusNames()
            .mNPops = GenCo.NPops
            .mPopIDs = GenCo.PopIDs()
            .mNAlleles = GenCo.NAlleles
            .mGenotypes = GenCo.Genotypes
            .mAlleleCounts = GenCo.AlleleCounts
            .mAlleleFrequencies = GenCo.AlleleFrequencies
            .mAlleleIDs = GenCo.AlleleIDs()
            .mMaxNAlleles = GenCo.MaxNAlleles
            .mIndIDs = GenCo.IndIDs()
            .mMaxNIndsPerPop = GenCo.MaxNIndsPerPop
            .mNIndsPerPop = GenCo.NIndsPerPop
            .mSampleSizes = GenCo.SampleSizes
        End With
        Return True

    End Function
    ''' <summary>
    ''' Drops the values cached from earlier data, so they are worked out again from the new data.
    ''' </summary>
    Private Sub ClearDerivedValues()
        ' Setting the array caches to Nothing and the widths to zero is the signal each lazy
        ' property checks before rebuilding.
        mHexp = Nothing
        mNGenotypesPopLocus = Nothing
        mDataMissing = Nothing
        mLocusIDsMaxLength = 0
        mMaxLengthPopID = 0
        mIndIDsMaxLength = 0
        mAlleleIDsMaxLength = 0
        mstrAlleleCountsToString = ""
    End Sub

    ''' <summary>
    ''' Per population and locus, expected heterozygosity is 1 minus the sum of squared allele
    ''' frequencies, scaled by n / (n - 1), where n is the gene-copy sample size. For example, two
    ''' alleles at 0.5 with n = 10 give 1 - 0.5 = 0.5, and 0.5 × 10 / 9 ≈ 0.556.
    ''' </summary>
    Public ReadOnly Property Hexp() As Double(,)
        Get
            Dim i, j, n As Integer
            ' Hexp is computed on first access only. Only a new read or simulation clears mHexp,
            ' so later changes to frequencies are not reflected.
            If mHexp Is Nothing Then
                ReDim mHexp(mNPops - 1, mNLoci - 1)
                For i = 0 To mNPops - 1
                    For j = 0 To mNLoci - 1
                        mHexp(i, j) = 1.0#
                        ' Only the locus's own alleles are summed; zero-padded cells past
                        ' NAlleles(j) would add nothing anyway.
                        For n = 0 To Me.mNAlleles(j) - 1
                            mHexp(i, j) = mHexp(i, j) - (Me.mAlleleFrequencies(i, j, n) ^ 2)
                        Next
                        'Sample size correction for Hexp - just according to Nei 1978!
                        mHexp(i, j) *= mSampleSizes(i, j) / (mSampleSizes(i, j) - 1)
                    Next
                Next
            End If
            Hexp = mHexp
        End Get
    End Property

    ''' <summary>
    ''' Averages Hexp over the loci that have gene copies in each population. For example, loci at
    ''' 0.6 and 0.4 with a third locus missing give (0.6 + 0.4) / 2 = 0.5.
    ''' </summary>
    Public Function HexpPopAvg() As Double()
        Dim dblHexpPopAvgs(mNPops - 1) As Double
        Dim n As Integer
        Dim i, j As Integer
        For i = 0 To mNPops - 1
            n = 0
            For j = 0 To mNLoci - 1
                If mSampleSizes(i, j) > 0 Then
                    n += 1
                    dblHexpPopAvgs(i) += Me.Hexp(i, j)
                End If
            Next
            dblHexpPopAvgs(i) /= n
        Next
        HexpPopAvg = dblHexpPopAvgs
    End Function

    ''' <summary>
    ''' Averages Hexp over the populations that have data at each locus, skipping cells whose sample
    ''' size is zero, the mirror of HexpPopAvg.
    ''' </summary>
    Public Function HexpLocusAvg() As Double()
        Dim dblHexpLocusAvgs(mNLoci - 1) As Double
        Dim n As Integer
        Dim i, j As Integer
        For j = 0 To mNLoci - 1
            n = 0
            For i = 0 To mNPops - 1
                If mSampleSizes(i, j) > 0 Then
                    n += 1
                    dblHexpLocusAvgs(j) += Me.Hexp(i, j)
                End If
            Next
            dblHexpLocusAvgs(j) /= n
        Next
        HexpLocusAvg = dblHexpLocusAvgs
    End Function


    ''' <summary>
    ''' Declared without a return type, so the text comes back as Object. Each line is a population
    ''' ID padded to the widest, two spaces and its mean Hexp to two decimals, with no newline after
    ''' the last line.
    ''' </summary>
    Function HexpPopAvgToString()
        Dim i As Integer
        Dim strOutput As String
        Dim dblHexpPopAvgs() As Double
        dblHexpPopAvgs = HexpPopAvg()
        For i = 0 To Me.NPops - 1
            strOutput &= PopIDs(i).PadRight(PopIDsMaxLength()) & Space(2) & dblHexpPopAvgs(i).ToString("0.00")
            If i < mNPops - 1 Then strOutput &= vbCrLf
        Next
        Return strOutput
    End Function

    ''' <summary>
    ''' Builds a table of Hexp with loci as columns and populations as rows. The per-population
    ''' "Avg" column appears only with more than one locus, the per-locus "Avg" row only with more
    ''' than one population, and the overall average only when both counts exceed one.
    ''' </summary>
    Public Function HexpToString() As String
        Dim strSeparator As String
        Dim dblGlobalAvg As Double
        Dim dblHexpLocusAvgs() As Double
        Dim dblHexpPopAvgs() As Double
        Dim strOutput As String
        Dim i, j As Integer
        ' All three averages are computed up front. Each one reads the Hexp property, so the first
        ' of them fills the cache.
        dblHexpLocusAvgs = HexpLocusAvg()
        dblHexpPopAvgs = HexpPopAvg()
        dblGlobalAvg = HexpGlobal()

        strOutput = Space(PopIDsMaxLength()) & vbTab
        For j = 0 To mNLoci - 1
            strOutput &= LocusIDs(j).PadRight(LocusIDsMaxLength) & vbTab
        Next
        If mNLoci > 1 Then strOutput &= vbTab & "Avg "
        strOutput &= vbCrLf

        strOutput &= vbCrLf

        For i = 0 To mNPops - 1
            strOutput &= Me.PopIDs(i).PadRight(PopIDsMaxLength) & vbTab
            For j = 0 To mNLoci - 1
                ' Values are padded to the locus column width so they line up under the padded
                ' locus headers.
                strOutput &= (Hexp(i, j).ToString("0.00")).PadRight(LocusIDsMaxLength()) & vbTab
            Next
            If mNLoci > 1 Then strOutput &= vbTab & dblHexpPopAvgs(i).ToString("0.00")
            strOutput &= vbCrLf
        Next

        If mNPops > 1 Then
            strOutput &= vbCrLf
            strOutput &= strSeparator
            strOutput &= "Avg".PadRight(PopIDsMaxLength) & vbTab
            For j = 0 To mNLoci - 1
                strOutput &= dblHexpLocusAvgs(j).ToString("0.00").PadRight(LocusIDsMaxLength())
                If j < mNLoci - 1 Then strOutput &= vbTab
            Next
            strOutput &= vbCrLf
        End If
        If mNPops > 1 And mNLoci > 1 Then
            strOutput &= vbCrLf & "Avg across all populations and loci: " & dblGlobalAvg.ToString("0.00")
        End If
        Return strOutput
    End Function

    ''' <summary>
    ''' Mean of Hexp over every population-locus cell that has data, which is not the mean of the
    ''' row averages when cells are missing. For example, population 1 at 0.6 and 0.4 and population
    ''' 2 at 0.8 with one locus missing give (0.6 + 0.4 + 0.8) / 3 = 0.6, whereas the row averages
    ''' 0.5 and 0.8 average to 0.65.
    ''' </summary>
    Public Function HexpGlobal() As Double
        Dim HexpGlobalAvg As Double
        Dim n As Integer
        Dim i, j As Integer
        For i = 0 To mNPops - 1
            For j = 0 To mNLoci - 1
                If mSampleSizes(i, j) > 0 Then
                    n += 1
                    HexpGlobalAvg += Me.Hexp(i, j)
                End If
            Next
        Next
        HexpGlobalAvg = HexpGlobalAvg / n
        Return HexpGlobalAvg
    End Function


    ''' <summary>
    ''' Returns a symmetric population-by-population distance matrix with a zero diagonal. For each
    ''' pair and locus it forms the two within-population homozygosities and their cross-product,
    ''' averages these over loci, and takes -ln(Jxy / √(Jx·Jy)).
    ''' </summary>
    Public Function Ds() As Double(,)
        Dim k, n As Integer
        Dim D(mNPops - 1, mNPops - 1) As Double
        Dim i, j As Integer
        'Single Locus
        Dim SL_Jx, SL_Jy As Double
        Dim WL_Jx As Double
        Dim WL_Jy As Double
        Dim WL_Jxy As Double
        Dim SL_Jxy As Double
        For i = 0 To mNPops - 1
            For j = i + 1 To mNPops - 1
                WL_Jx = 0
                WL_Jy = 0
                WL_Jxy = 0
                For k = 0 To Me.mNLoci - 1
                    SL_Jx = 0
                    SL_Jy = 0
                    SL_Jxy = 0
                    For n = 0 To Me.mNAlleles(k) - 1
                        ' SL_Jx and SL_Jy accumulate the sum of squared frequencies (homozygosity),
                        ' and SL_Jxy the sum of cross products.
                        SL_Jx += mAlleleFrequencies(i, k, n) ^ 2
                        SL_Jy += mAlleleFrequencies(j, k, n) ^ 2
                        SL_Jxy += mAlleleFrequencies(i, k, n) * mAlleleFrequencies(j, k, n)
                    Next
                    'Sample size correction - ala Nei, 1973: (n sum p^2 - 1) / (n - 1)
                    SL_Jx = (SL_Jx * mSampleSizes(i, k) - 1) / (mSampleSizes(i, k) - 1)
                    SL_Jy = (SL_Jy * mSampleSizes(j, k) - 1) / (mSampleSizes(j, k) - 1)
                    WL_Jx += SL_Jx
                    WL_Jy += SL_Jy
                    WL_Jxy += SL_Jxy
                Next
                'Population means
                WL_Jx /= Me.mNLoci
                WL_Jy /= Me.mNLoci
                WL_Jxy /= Me.mNLoci
                If WL_Jx * WL_Jy > 0 Then
                    ' If the two populations share no alleles, Jxy is 0, Math.Log returns negative
                    ' infinity, and the distance is positive infinity.
                    D(i, j) = -Math.Log(WL_Jxy / Math.Sqrt(WL_Jy * WL_Jx))
                Else
                    ' When the product is not positive, Jx = 0 gives 0 and Jy = 0 gives 9999. If
                    ' both are zero the later test wins and the result is 9999; a negative product
                    ' with neither zero leaves the initial 0.
                    If WL_Jx = 0 Then
                        D(i, j) = 0
                    End If

                    If WL_Jy = 0 Then
                        D(i, j) = 9999
                    End If
                End If

                ' Only the upper triangle is computed; mirroring it fills the lower triangle.
                D(j, i) = D(i, j)
            Next
        Next

        Return D

    End Function

    ''' <summary>
    ''' Returns one multi-locus, multi-allele theta for all populations at once: the sum of
    ''' component a over every locus and allele, divided by the sum of a + b + c. Sample sizes are
    ''' individuals with complete genotypes from NGenotypesPopLocus, and r is the number of
    ''' populations. The result is 0 when the denominator sums to zero.
    ''' </summary>
    Public Function ThetaWC() As Double
        'Weir & Cockerham as described in Weir & Cockerham PEA p. 178,
        'Table 2 column 2: One population from which were sampled 
        'nu_i individuals

        'For theta values only

        'SampleSizes: Number of individuals sampled at each population 

        '------------------------
        'ALGORITHM
        'Following Excoffier 1996 Bernese lecture notes
        'Excoffier et al 1992
        '-------------------------

        'ThetaWC is average(a) dividedby average(a+b+c)
        'Multiple alleles statistic
        'Sisvar = a
        'Simatrixvar = b
        'simtrixvar = c
        'ThetaWC = a / (a + b + c)

        'These are given in Excoffier et al 1992 p. 480 after eq. 5
        'Sample sizes across populations (not within population)
        'n - mean sample size across populations

        Dim i, n As Integer
        Dim pop_het_freq As Double
        Dim sample_size_global As Double
        Dim S2 As Double
        Dim IJexp As Double
        Dim het_freq As Double
        Dim theta_multiple_alleles As Double

        Dim num_i, num_j As Integer

        Dim iallele_global_freq As Double

        Dim theta_a_global As Double
        Dim theta_b_global As Double
        Dim theta_c_global As Double
        Dim theta_numerator As Double
        Dim theta_denominator As Double
        Dim counter As Integer
        Dim j As Integer
        ' r is fixed at the number of populations, so populations without data at a locus still
        ' count in r and in the means below.
        Dim locus_n_pops As Integer = mNPops

        For i = 0 To Me.NLoci - 1
            For n = 0 To Me.NAlleles(i) - 1
                'Allele specific freq
                theta_a_global = 0
                theta_b_global = 0
                theta_c_global = 0

                sample_size_global = 0
                For j = 0 To Me.NPops - 1
                    sample_size_global += Me.NGenotypesPopLocus(j, i)
                Next
                ' Mean sample size across populations; for example, 10 and 20 individuals give 15.
                sample_size_global = sample_size_global / locus_n_pops
                S2 = 0
                For j = 0 To Me.NPops - 1
                    S2 += Me.NGenotypesPopLocus(j, i) ^ 2
                Next
                ' Sample-size spread term: r·n̄ minus Σn² / (r·n̄), over r - 1. With 10 and 20
                ' individuals: 30 - 500 / 30 ≈ 13.33, divided by 1 gives 13.33.
                S2 = ((locus_n_pops * sample_size_global) - (S2 / (locus_n_pops * sample_size_global))) / (locus_n_pops - 1)
                iallele_global_freq = 0
                For j = 0 To Me.NPops - 1
                    iallele_global_freq += Me.NGenotypesPopLocus(j, i) * Me.AlleleFrequencies(j, i, n)
                Next
                ' Frequency of allele n averaged over populations, weighted by each population's
                ' complete-genotype count.
                iallele_global_freq = iallele_global_freq / (locus_n_pops * sample_size_global)
                IJexp = 0
                For j = 0 To Me.NPops - 1
                    IJexp += Me.NGenotypesPopLocus(j, i) * ((Me.AlleleFrequencies(j, i, n) - iallele_global_freq) ^ 2)
                Next

                ' Weighted variance of the allele frequency among populations: Σ n_j (p_j - p̄)² /
                ' ((r - 1) n̄).
                IJexp = IJexp / ((locus_n_pops - 1) * sample_size_global)
                het_freq = 0
                For j = 0 To Me.NPops - 1

                    pop_het_freq = 0

                    For counter = 0 To Me.NIndsPerPop(j) - 1
                        num_i = Me.Genotypes(j, counter, i, 0)
                        num_j = Me.Genotypes(j, counter, i, 1)
                        ' Only heterozygous individuals with both alleles present contribute.
                        ' After the division below, pop_het_freq is the proportion of
                        ' individuals heterozygous for allele n.
                        If num_i <> num_j Then
                            If num_i <> -1 Then
                                If num_j <> -1 Then
                                    ' A heterozygote such as 3/5 adds 1 toward allele 3 and 1
                                    ' toward allele 5, while a homozygote 3/3 adds nothing.
                                    If num_i = n Then pop_het_freq += 1
                                    If num_j = n Then pop_het_freq += 1
                                End If

                            End If

                        End If
                    Next
                    pop_het_freq /= Me.NGenotypesPopLocus(j, i)
                    het_freq += Me.NGenotypesPopLocus(j, i) * pop_het_freq
                Next

                ' Weighted mean, over populations, of the proportion of individuals heterozygous
                ' for allele n.
                het_freq = het_freq / (locus_n_pops * sample_size_global)
                'Theta = Excoffier a / (Excoffier a + b + c)
                'a
                theta_a_global = (sample_size_global / S2) * _
                (IJexp - (1 / (sample_size_global - 1)) * _
                (iallele_global_freq * (1 - iallele_global_freq) - _
                (IJexp * ((locus_n_pops - 1) / locus_n_pops)) - _
                ((1 / 4) * het_freq)))

                'b
                theta_b_global = (sample_size_global / (sample_size_global - 1)) * _
                    (iallele_global_freq * (1 - iallele_global_freq) - _
                    (locus_n_pops - 1) * IJexp / locus_n_pops - _
                    (((2 * sample_size_global) - 1) / (4 * sample_size_global)) * het_freq)

                'c
                theta_c_global = (1 / 2) * het_freq

                ' These two sums are declared without an initializer and never reset, so they
                ' accumulate over every allele of every locus before the single ratio is taken.
                theta_numerator += theta_a_global
                theta_denominator += theta_a_global + theta_b_global + theta_c_global
            Next
        Next

        If theta_denominator <> 0 Then
            theta_multiple_alleles = theta_numerator / theta_denominator
        End If

        If theta_denominator = 0 Then
            theta_multiple_alleles = 0.0#
        End If

        ThetaWC = theta_multiple_alleles
    End Function

    ''' <summary>
    ''' Lists each locus ID, its allele count in parentheses and its allele labels. Every label
    ''' except the last is padded to the widest label plus 2; the last ends the line, and a blank
    ''' line separates loci.
    ''' </summary>
    Public Function AlleleListToString() As String
        Dim i, j As Integer
        Dim strOutput As String = "Locus".PadRight(Me.LocusIDsMaxLength) & vbTab & "Na".PadRight(AlleleIDsMaxLength) & vbTab & "Alleles" & vbCrLf
        strOutput &= vbCrLf
        For i = 0 To mNLoci - 1
            strOutput &= LocusIDs(i).PadRight(LocusIDsMaxLength) & vbTab & "(" & mNAlleles(i) & ")" & vbTab
            For j = 0 To mNAlleles(i) - 1
                If j < mNAlleles(i) - 1 Then strOutput &= CStr(mAlleleIDs(i, j)).PadRight(Me.AlleleIDsMaxLength + 2)
                If j = mNAlleles(i) - 1 Then strOutput &= mAlleleIDs(i, j) & vbCrLf
            Next
            If i < mNLoci - 1 Then strOutput &= vbCrLf
        Next
        Return strOutput
    End Function

    ''' <summary>
    ''' Tabulates, for each population, the number of individuals (the N column) and, per locus, the
    ''' individuals with at least one copy typed. An individual typed (4, -1) is counted here but
    ''' not in NGenotypesPopLocus, which requires both copies.
    ''' </summary>
    Public Function SampleSizesToString() As String
        Dim strOutput As String = "Number of genotypes at each locus" & vbCrLf
        Dim strRow As String
        Dim counter As Integer
        Dim j As Integer
        Dim locus As Integer
        Dim pop, i As Integer
        strOutput &= vbCrLf
        strOutput &= Space(PopIDsMaxLength) & vbTab 'Start new line
        strOutput &= "N".PadRight(LocusIDsMaxLength) & vbTab
        For j = 0 To Me.NLoci - 1
            strOutput &= Me.LocusIDs(j).PadRight(Me.LocusIDsMaxLength)
            If j < Me.NLoci - 1 Then strOutput &= vbTab
        Next
        strOutput &= vbCrLf
        For pop = 0 To Me.NPops - 1
            strRow = Me.PopIDs(pop).PadRight(Me.PopIDsMaxLength) & vbTab 'Row title
            strRow &= mNIndsPerPop(pop).ToString.PadRight(LocusIDsMaxLength) & vbTab
            For locus = 0 To Me.NLoci - 1
                counter = 0
                For i = 0 To Me.mNIndsPerPop(pop) - 1
                    ' Missing copies are -1 and real allele indices start at 0, so "> -1" means
                    ' that copy is present.
                    If mGenotypes(pop, i, locus, 0) > -1 Or mGenotypes(pop, i, locus, 1) > -1 Then
                        counter += 1
                    End If
                Next
                strRow &= counter.ToString.PadRight(LocusIDsMaxLength)
                If locus < Me.NLoci - 1 Then strRow &= vbTab
            Next
            If pop < Me.NPops - 1 Then strRow &= vbCrLf
            strOutput &= strRow
        Next
        Return strOutput
    End Function

    ''' <summary>
    ''' Tabulates, per population and locus, the individuals with at least one copy missing, showing
    ''' "-" instead of 0 so that complete cells stand out.
    ''' </summary>
    Public Function MissingDataCountsToString() As String
        Dim strOutput As String = Space(PopIDsMaxLength) & vbTab
        Dim strRow As String
        Dim counter As Integer
        Dim j As Integer
        Dim locus As Integer
        Dim pop, i As Integer
        For j = 0 To NLoci - 1
            strOutput &= LocusIDs(j).PadRight(LocusIDsMaxLength)
            If j < NLoci - 1 Then strOutput &= vbTab
        Next
        strOutput &= vbCrLf
        For pop = 0 To NPops - 1
            strRow = PopIDs(pop).PadRight(Me.PopIDsMaxLength) & vbTab
            For locus = 0 To NLoci - 1
                counter = 0
                For i = 0 To mNIndsPerPop(pop) - 1
                    If mGenotypes(pop, i, locus, 0) = -1 Or mGenotypes(pop, i, locus, 1) = -1 Then
                        counter += 1
                    End If
                Next
                If counter = 0 Then
                    strRow &= "-".PadRight(LocusIDsMaxLength)
                End If
                If counter > 0 Then
                    strRow &= counter.ToString.PadRight(LocusIDsMaxLength)
                End If
                If locus < NLoci - 1 Then strRow &= vbTab
            Next
            If pop < NPops - 1 Then
                strRow &= vbCrLf
            End If
            strOutput &= strRow
        Next
        Return strOutput
    End Function



    ''' <summary>
    ''' Lays out the pairwise theta matrix with the overall theta below it. Column headings are the
    ''' first 6 characters of each population ID, and the diagonal is six spaces, the width of a
    ''' value formatted "0.0000".
    ''' </summary>
    Public Function ThetaWCPairwiseToString() As String
        'Outputs the pairwise Theta WC values followed by the overall theta WC value
        Dim i, j As Integer
        Dim pairwise_theta(,) As Double
        Dim overall_theta_WC As Double
        overall_theta_WC = ThetaWC()
        pairwise_theta = ThetaWCPairwise()
        'Now organize this into an awful string
        Dim strOutput As New System.Text.StringBuilder

        'Column headings
        strOutput.Append(Space(PopIDsMaxLength()) & vbTab)
        For i = 0 To mNPops - 1
            strOutput.Append(Left(PopIDs(i), 6))
            If i < mNPops - 1 Then strOutput.Append(vbTab)
        Next
        strOutput.Append(vbCrLf)

        'Rows
        For i = 0 To Me.NPops - 1
            strOutput.Append(PopIDs(i).PadRight(PopIDsMaxLength) & vbTab)
            'Row titles
            For j = 0 To NPops - 1
                If i = j Then strOutput.Append("      ")
                If i <> j Then strOutput.Append(pairwise_theta(i, j).ToString("0.0000"))
                If j < NPops - 1 Then strOutput.Append(vbTab)
            Next
            'Do not put return after last row
            If i < mNPops - 1 Then strOutput.Append(vbCrLf)
        Next

        'Double return - new paragraph style
        strOutput.Append(vbCrLf)
        strOutput.Append(vbCrLf)

        strOutput.Append("Overall theta = " & overall_theta_WC.ToString("0.0000"))

        ThetaWCPairwiseToString = strOutput.ToString

    End Function

    ''' <summary>
    ''' For each pair of populations, applies the same a / (a + b + c) components as ThetaWC with r
    ''' = 2 and the pair's complete-genotype counts, summing a and a + b + c over all loci and
    ''' alleles. Negative ratios are raised to 0; the matrix is symmetric with a zero diagonal.
    ''' </summary>
    Public Function ThetaWCPairwise() As Double(,)
        Dim a, b, c As Double
        Dim col_index As Integer
        Dim row_index As Integer

        'Weir & Cockerham as described in Weir & Cockerham PEA p. 178,
        'Table 2 column 2: One population from which were sampled 
        'nu_i individuals

        'For theta values only

        'SampleSizes: Number of individuals sampled at each population - could be 
        'less than the size of the population

        '------------------------
        'ALGORITHM
        'Following Excoffier 1996 Bernese lecture notes
        '-------------------------
        '
        'ThetaWC is average(a) dividedby average(a+b+c)
        'In this case, where we have two populations, 
        'a, b, c are calculated for each pair of populations.
        'IJ_exp is the value specified in Weir 1996 eq. 5.12

        'Excoffier et al 1992
        'Multiple alleles statistic
        'Sisvar = a
        'Simatrixvar = b
        'simtrixvar = c
        'ThetaWC = a / (a + b + c)
        'These are given in Excoffier et al 1992 p. 480 after eq. 5

        'Sample sizes across populations (not within population)
        'n - mean sample size across populations - sample size in Excoffier

        Dim dblABCGlobal(2) As Double
        Dim allele_freq_i As Double
        Dim allele_freq_j As Double
        Dim sample_size_i As Integer
        Dim sample_size_j As Integer
        Dim sample_size_global As Double
        Dim S2_i_j As Double
        Dim i_j_exp_global As Double
        Dim i_freq As Double
        Dim j_freq As Double
        Dim global_allele_freq As Double

        Dim num_i, num_j, locus_index As Integer
        Dim allele_index As Integer
        Dim counter As Integer
        Dim locus_n_pops As Integer = 2
        Dim pairwise_theta(,) As Double = New Double(mNPops - 1, mNPops - 1) {}
        For row_index = 0 To mNPops - 1
            For col_index = (row_index + 1) To mNPops - 1
                ' The two sums are reset for each pair so that pairs do not share totals.
                dblABCGlobal(0) = 0
                dblABCGlobal(1) = 0
                For locus_index = 0 To NLoci - 1
                    For allele_index = 0 To NAlleles(locus_index) - 1
                        i_j_exp_global = 0

                        sample_size_i = Me.NGenotypesPopLocus(row_index, locus_index)
                        sample_size_j = Me.NGenotypesPopLocus(col_index, locus_index)
                        allele_freq_i = mAlleleFrequencies(row_index, locus_index, allele_index)
                        allele_freq_j = mAlleleFrequencies(col_index, locus_index, allele_index)

                        sample_size_global = (sample_size_i + sample_size_j) / 2

                        S2_i_j = (sample_size_i ^ 2 + sample_size_j ^ 2)
                        ' With r = 2 this is 2n̄ - (n_i² + n_j²) / (2n̄). For 10 and 20
                        ' individuals: 30 - 500 / 30 ≈ 13.33.
                        S2_i_j = 2 * sample_size_global - (S2_i_j / (2 * sample_size_global))

                        ' Frequency of the allele pooled over the two populations, weighted by
                        ' their complete-genotype counts.
                        global_allele_freq = (sample_size_i * allele_freq_i + sample_size_j * _
                                              allele_freq_j) / (2 * sample_size_global)


                        i_j_exp_global = sample_size_i * (allele_freq_i - global_allele_freq) ^ 2 + _
                                         sample_size_j * (allele_freq_j - global_allele_freq) ^ 2
                        ' With r - 1 = 1, dividing by n̄ gives the weighted variance Σ n (p - p̄)²
                        ' / ((r - 1) n̄).
                        i_j_exp_global /= sample_size_global


                        'Specific to population row_index
                        i_freq = 0
                        For counter = 0 To Me.mNIndsPerPop(row_index) - 1
                            num_i = Me.mGenotypes(row_index, counter, locus_index, 0)
                            num_j = Me.mGenotypes(row_index, counter, locus_index, 1)
                            If num_i <> -1 Then
                                If num_j <> -1 Then
                                    If num_i <> num_j Then
                                        If num_i = allele_index Then i_freq += 1
                                        If num_j = allele_index Then i_freq += 1
                                    End If
                                End If
                            End If
                        Next
                        ' Proportion of the row population's complete genotypes that are
                        ' heterozygous and carry this allele.
                        i_freq /= sample_size_i

                        'Specific to 'column' population
                        j_freq = 0
                        For counter = 0 To Me.mNIndsPerPop(col_index) - 1
                            num_i = Me.mGenotypes(col_index, counter, locus_index, 0)
                            num_j = Me.mGenotypes(col_index, counter, locus_index, 1)
                            If num_i <> -1 Then
                                If num_j <> -1 Then
                                    If num_i <> num_j Then
                                        If num_i = allele_index Then j_freq += 1
                                        If num_j = allele_index Then j_freq += 1
                                    End If
                                End If
                            End If
                        Next
                        j_freq /= sample_size_j

                        'Whatever 'freq' is
                        allele_freq_i = (sample_size_i * i_freq + sample_size_j * j_freq) / (2 * sample_size_global)
                        'Using symbol letters of Weir p. 178, Table 2
                        'numeric code SIGI in Excoffier 2nd edition
                        a = (sample_size_global / S2_i_j) * (i_j_exp_global - (1 / (sample_size_global - 1)) * _
                             (global_allele_freq * (1 - global_allele_freq) - _
                             i_j_exp_global * (locus_n_pops - 1) / locus_n_pops - (1 / 4) * allele_freq_i))
                        'numeric code SIGII in Excoffier 2nd edition
                        b = (sample_size_global / (sample_size_global - 1)) * _
                            (global_allele_freq * (1 - global_allele_freq) - _
                            (locus_n_pops - 1) * i_j_exp_global / locus_n_pops - _
                            (((2 * sample_size_global) - 1) / (4 * sample_size_global)) * _
                            allele_freq_i)
                        'numeric code SIGIII in Excoffier 2nd edition
                        c = (1 / 2) * allele_freq_i

                        dblABCGlobal(0) += a
                        dblABCGlobal(1) += (a + b + c)
                    Next
                Next


                ' Ratio of the summed components for the pair across loci and alleles.
                pairwise_theta(row_index, col_index) = dblABCGlobal(0) / dblABCGlobal(1)
                If pairwise_theta(row_index, col_index) < 0 Then pairwise_theta(row_index, col_index) = 0
                pairwise_theta(col_index, row_index) = pairwise_theta(row_index, col_index)
            Next
        Next
        Return pairwise_theta
    End Function

    ''' <summary>
    ''' Pairwise theta that uses only allele frequencies and complete-genotype counts, with no
    ''' heterozygote counts, and corrects for unequal sample sizes through the squared coefficient
    ''' of variation of the pair's two counts. Negative values are raised to 0 and the matrix is
    ''' made symmetric.
    ''' </summary>
    Public Function ThetaWCPairwise_RandomUnion() As Double(,)
        'Weir & Cockerham as described in Weir & Cockerham PEA p. 178,
        'Table 2 column 2: One population from which were sampled 
        'nu_i individuals

        'For theta values only

        'SampleSizes: Number of individuals sampled at each population - could be 
        'less than the size of the population

        'Following Excoffier 1996 Bernese lecture notes
        '
        'ThetaWC is average(a) dividedby average(a+b+c)
        'In this case, where we have two populations, 
        'the components are calculated for each pair of populations,
        'allowing for the variation in sample sizes between the two populations.

        'Sample sizes across populations (not within population)
        'n - mean sample size across populations - sample size in Excoffier

        Dim dblABCGlobal(2) As Double
        Dim allele_freq_i As Double
        Dim allele_freq_j As Double
        Dim sample_size_i As Integer
        Dim sample_size_j As Integer
        Dim sample_size_global As Double
        Dim sample_size_cv2 As Double
        Dim i_j_exp_global As Double
        Dim global_allele_freq As Double

        Dim row_index, col_index, locus_index As Integer
        Dim allele_index As Integer
        Dim pairwise_theta(,) As Double = New Double(mNPops - 1, mNPops - 1) {}
        For row_index = 0 To mNPops - 1
            For col_index = (row_index + 1) To mNPops - 1
                dblABCGlobal(0) = 0
                dblABCGlobal(1) = 0
                For locus_index = 0 To NLoci - 1
                    For allele_index = 0 To NAlleles(locus_index) - 1
                        i_j_exp_global = 0

                        sample_size_i = Me.NGenotypesPopLocus(row_index, locus_index)
                        sample_size_j = Me.NGenotypesPopLocus(col_index, locus_index)
                        allele_freq_i = mAlleleFrequencies(row_index, locus_index, allele_index)
                        allele_freq_j = mAlleleFrequencies(col_index, locus_index, allele_index)

                        sample_size_global = (sample_size_i + sample_size_j) / 2

                        'Squared coefficient of variation of the sample sizes
                        sample_size_cv2 = ((sample_size_i - sample_size_global) ^ 2 + (sample_size_j - sample_size_global) ^ 2) / 2
                        sample_size_cv2 = Math.Sqrt(sample_size_cv2)
                        sample_size_cv2 /= sample_size_global
                        ' Continuing the example, √25 = 5, 5 / 15 ≈ 0.333, and squaring gives ≈
                        ' 0.111.
                        sample_size_cv2 = sample_size_cv2 ^ 2

                        global_allele_freq = (sample_size_i * allele_freq_i + sample_size_j * _
                                              allele_freq_j) / (2 * sample_size_global)


                        i_j_exp_global = sample_size_i * (allele_freq_i - global_allele_freq) ^ 2 + _
                                         sample_size_j * (allele_freq_j - global_allele_freq) ^ 2
                        i_j_exp_global /= sample_size_global

                        ' Numerator term: s² minus (p̄(1 - p̄) - s² / 2) / (2n̄ - 1), summed over
                        ' alleles and loci.
                        dblABCGlobal(0) += i_j_exp_global - (1 / (2 * sample_size_global - 1)) * _
                            (global_allele_freq * (1 - global_allele_freq) - 0.5 * i_j_exp_global)
                        ' Denominator term: p̄(1 - p̄) and s² / 2, each scaled by 1 ∓ 2n̄·CV² /
                        ' (2(2n̄ - 1)), so equal sample sizes (CV² = 0) leave p̄(1 - p̄) + s² / 2.
                        dblABCGlobal(1) += (1 - 2 * sample_size_global * sample_size_cv2 / ((2 * sample_size_global - 1) * 2)) * _
                            global_allele_freq * (1 - global_allele_freq) + _
                            i_j_exp_global / 2 * (1 + 2 * sample_size_global * sample_size_cv2 / ((2 * sample_size_global - 1) * 2))
                    Next
                Next

                pairwise_theta(row_index, col_index) = dblABCGlobal(0) / dblABCGlobal(1)
                If pairwise_theta(row_index, col_index) < 0 Then pairwise_theta(row_index, col_index) = 0
                pairwise_theta(col_index, row_index) = pairwise_theta(row_index, col_index)

            Next
        Next
        Return pairwise_theta
    End Function

    ''' <summary>
    ''' Builds a tree from the pairwise theta matrix through Phylogeny.NJTreeNexusString, asks the
    ''' user for a file name, and writes a NEXUS trees block whose TRANSLATE table maps population
    ''' numbers to population IDs.
    ''' </summary>
    Public Sub MakeNJTreeViewFile()
        Dim strFileName, outfile, nexus_string As String
        Dim i As Integer
        Dim pairwise_theta(,) As Double
        pairwise_theta = Me.ThetaWCPairwise()
        nexus_string = Phylogeny.NJTreeNexusString(pairwise_theta)
        strFileName = FileProcedures.Files_GetFileNameToSaveAs("Tree view file | .tre", "Name of File to Create")
        ' Header
        outfile = "#NEXUS" & vbCrLf
        ' Empty line
        outfile &= vbCrLf & vbCrLf
        ' START of next block
        outfile &= "BEGIN TREES;" & vbCrLf
        ' Insert comment using separators [ ]
        outfile &= "[!]" & vbCrLf
        ' Translate population numbers to population IDs
        outfile &= vbTab & "TRANSLATE" & vbCrLf
        For i = 0 To mNPops - 1
            ' Population numbers start at 0 and follow the row order of the theta matrix, giving
            ' lines such as tab, "0", tab, ID, with a comma after every entry but the last.
            outfile &= vbTab & CStr(i) & vbTab & PopIDs(i)
            'Do not print after final entry
            If i < (mNPops - 1) Then
                outfile &= ","
            End If
            outfile &= vbCrLf
        Next
        outfile &= vbTab & ";" & vbCrLf
        '# Tree
        outfile &= "UTREE * Fst_Weir&Cockerham_1984 = " & nexus_string & ";" & vbCrLf
        ' End of block
        outfile &= "ENDBLOCK;"
        FileProcedures.Files_WriteToFile(strFileName, outfile)
    End Sub

    ''' <summary>
    ''' Writes one block per locus: the locus ID, a header row of allele labels, then one row of
    ''' frequencies per population. Each label is 2 spaces plus the label padded to 4, and each
    ''' frequency is "0.00" padded to 6, so labels sit above their values.
    ''' </summary>
    Public Function AlleleFrequenciesToString() As String
        Dim i, j, n, MaxLength As Integer
        Dim strOutput As New Text.StringBuilder
        For i = 0 To Me.NPops - 1
            If Len(Me.PopIDs(i)) > MaxLength Then MaxLength = Len(Me.PopIDs(i))
        Next
        For i = 0 To NLoci - 1
            ' Reading LocusIDs here creates default locus names if needed, which lets the loop
            ' below read mLocusIDs directly.
            If Len(Me.LocusIDs(i)) > MaxLength Then MaxLength = Len(Me.LocusIDs(i))
        Next
        For i = 0 To NLoci - 1
            strOutput.Append(mLocusIDs(i) & vbCrLf)
            ' The label column is the widest population or locus ID plus 4, so population names
            ' and the blank header cell have the same width.
            strOutput.Append(" ".PadRight(MaxLength + 4))
            For n = 0 To NAlleles(i) - 1
                strOutput.Append("  " & AlleleIDs(i, n).ToString.PadRight(4))
            Next
            strOutput.Append(vbCrLf)
            For j = 0 To mNPops - 1
                strOutput.Append(Me.PopIDs(j).PadRight(MaxLength + 4))
                For n = 0 To NAlleles(i) - 1
                    strOutput.Append(mAlleleFrequencies(j, i, n).ToString("0.00").PadLeft(6))
                Next
                strOutput.Append(vbCrLf)
            Next
            If i < NLoci - 1 Then strOutput.Append(vbCrLf & vbCrLf)
        Next
        AlleleFrequenciesToString = strOutput.ToString
    End Function


    ''' <summary>
    ''' Formats a matrix indexed (population, locus) as a table with the given number format and
    ''' delimiter. The column width is the larger of the locus-ID width and the format string's
    ''' length, so a value such as "0.000" fits. The ByRef arguments are only read, and when
    ''' averages are requested the method shows a message box and adds none.
    ''' </summary>
    Public Function PopLocusTableToString(ByRef D(,) As Double, ByRef blnIncludeAvg As Boolean, ByVal strFormat As String, ByVal strDelimiter As String) As String
        Dim AvgPopByLocus(NPops - 1) As Double
        Dim AvgLocusByPop(NLoci - 1) As Double
        Dim sb As New Text.StringBuilder
        Dim i, j, MaxLength As Integer
        MaxLength = Math.Max(LocusIDsMaxLength(), strFormat.Length)
        If blnIncludeAvg Then MsgBox("Avg function not yet available")
        'For row labels
        sb.Append(Space(PopIDsMaxLength))
        sb.Append(strDelimiter)
        For i = 0 To NLoci - 1
            sb.Append(LocusIDs(i).PadRight(MaxLength))
            If i < NLoci - 1 Then sb.Append(strDelimiter)
        Next
        sb.Append(vbCrLf)

        For i = 0 To NPops - 1
            sb.Append(PopIDs(i).PadRight(PopIDsMaxLength))
            sb.Append(strDelimiter)
            For j = 0 To NLoci - 1
                sb.Append(D(i, j).ToString(strFormat).PadRight(MaxLength))
                If j < NLoci - 1 Then sb.Append(strDelimiter)
            Next
            sb.Append(vbCrLf)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Rebuilds allele counts, allele frequencies and gene-copy sample sizes from mGenotypes. For
    ''' example, individuals (0,1), (0,0) and (1,-1) give counts 3 and 2, a sample size of 5, and
    ''' frequencies 0.6 and 0.4. The Hexp, complete-genotype and missing-data caches are not cleared
    ''' here.
    ''' </summary>
    Public Sub CalculateCountsFrequenciesSampleSizes()

        'JUST CALCULATES allele frequencies, allele counts and sample size
        Dim frequency As Double
        Dim allele1, allele2, locus, pop, i_individual, n As Integer
        'Initialize the allele counts array
        ReDim mAlleleCounts(Me.NPops - 1, Me.NLoci - 1, Me.MaxNAlleles - 1)
        ReDim mAlleleFrequencies(Me.NPops - 1, Me.NLoci - 1, Me.MaxNAlleles - 1)
        ReDim mSampleSizes(Me.NPops - 1, Me.NLoci - 1)
        For pop = 0 To Me.NPops - 1
            For locus = 0 To Me.NLoci - 1
                Dim total As Double = 0
                'Calculate the counts and the sample sizes
                For i_individual = 0 To Me.mNIndsPerPop(pop) - 1
                    allele1 = Me.Genotypes(pop, i_individual, locus, 0)
                    allele2 = Me.Genotypes(pop, i_individual, locus, 1)
                    'These are allele frequencies and allele counts and SS
                    If allele1 <> -1 Then
                        mAlleleCounts(pop, locus, allele1) = mAlleleCounts(pop, locus, allele1) + 1
                        mSampleSizes(pop, locus) = mSampleSizes(pop, locus) + 1
                    End If
                    If allele2 <> -1 Then
                        mAlleleCounts(pop, locus, allele2) = mAlleleCounts(pop, locus, allele2) + 1
                        mSampleSizes(pop, locus) = mSampleSizes(pop, locus) + 1
                    End If
                Next
                'Now calculate the freqs, using previously calculated SS
                For n = 0 To Me.NAlleles(locus) - 1
                    ' Integer division with "/" yields a Double. With no copies at a locus the
                    ' result is NaN, which fails both comparisons of the check below, so no error
                    ' is raised for that cell.
                    frequency = mAlleleCounts(pop, locus, n) / mSampleSizes(pop, locus)
                    Me.mAlleleFrequencies(pop, locus, n) = frequency
                    total += frequency
                Next
                ' Allows rounding slack in the sum of frequencies; any total outside 0.9999 to
                ' 1.00001 raises an error.
                If total < 0.9999 Or total > 1.00001 Then Err.Raise(9999, , "Object: AlleleCountsInPops" & vbCrLf & _
                         "Problem: Allele frequencies don't sum to 1.0.")

            Next
        Next
    End Sub



    'Hardy-Weinberg test p-values following Rousset and Raymond,
    'by randomizing the alleles within each population and locus

    Public Function HWTestPValuesRoussetRaymond(ByVal NRandomizations As Integer) As Double(,)
        Dim Ustat1 As Double
        Dim allele1, allele2 As Integer
        Dim D() As Integer
        Dim UstatRand As Double
        Dim PvaluesgenotypeRej(,) As Double
        Dim population As Integer
        Dim locus As Integer
        Dim k As Integer
        Dim k2 As Integer
        Dim q As Integer

        PvaluesgenotypeRej = New Double(mNPops - 1, mNLoci - 1) {}

        For population = 0 To mNPops - 1

            ' Sized per population to hold two copies per individual; each locus then overwrites
            ' every entry before shuffling.
            ReDim D(((mNIndsPerPop(population) * 2) - 1))
            For locus = 0 To mNLoci - 1
                For q = 0 To mNIndsPerPop(population) - 1
                    ' Copies of individual q sit at positions 2q and 2q + 1, so pairs (0,1),
                    ' (2,3), ... form the genotypes both before and after shuffling.
                    D((2 * q)) = mGenotypes(population, q, locus, 0)
                    D(((2 * q) + 1)) = mGenotypes(population, q, locus, 1)
                Next


                Ustat1 = 0
                For k = 0 To mNIndsPerPop(population) - 1
                    allele1 = D((2 * k))
                    allele2 = D(((2 * k) + 1))
                    If allele1 <> -1 Then
                        If allele2 <> -1 Then
                            If allele1 = allele2 Then
                                Ustat1 += 1 / Me.mAlleleFrequencies(population, locus, allele1)
                            End If
                        End If
                    End If
                Next

                ' D is not refilled between randomizations, so each shuffle begins from the order
                ' the previous one left.
                For k = 1 To NRandomizations
                    RandomNumbers.RandomizeArray(D)
                    UstatRand = 0

                    For k2 = 0 To mNIndsPerPop(population) - 1
                        allele1 = D((2 * k2))
                        allele2 = D(((2 * k2) + 1))
                        If allele1 <> -1 Then
                            If allele2 <> -1 Then
                                If allele1 = allele2 Then
                                    UstatRand += 1 / Me.mAlleleFrequencies(population, locus, allele1)
                                End If
                            End If
                        End If
                    Next
                    ' Randomizations with a statistic at least as large are counted, ties included.
                    ' After dividing by NRandomizations the value lies between 0 and 1.
                    If UstatRand >= Ustat1 Then
                        PvaluesgenotypeRej(population, locus) += 1
                    End If


                Next
                PvaluesgenotypeRej(population, locus) = PvaluesgenotypeRej(population, locus) / NRandomizations
            Next
        Next
        Return PvaluesgenotypeRej
    End Function

    Public Function HWTestResultsToString(ByVal NRandomizations As Integer) As String
        Dim sb As New Text.StringBuilder
        Dim PvaluesgenotypeRej(,) As Double
        Dim strFormat As String
        Dim PopLocusTableString As String
        ' The decimals of the p-values follow the number of randomizations: up to 100 gives 2, up
        ' to 1000 gives 3, and more gives 4; for example, 500 uses "0.000".
        If NRandomizations <= 100 Then
            strFormat = "0.00"
        ElseIf NRandomizations <= 1000 Then
            strFormat = "0.000"
        Else
            strFormat = "0.0000"
        End If
        PvaluesgenotypeRej = HWTestPValuesRoussetRaymond(NRandomizations)
        ' The table uses four spaces as the delimiter and asks for no averages.
        PopLocusTableString = PopLocusTableToString(PvaluesgenotypeRej, False, strFormat, Space(4))
        sb.Append("Hardy-Weinberg test for heterozygote deficiency" & vbCrLf)
        sb.Append(vbCrLf)
        sb.Append("This randomization tests uses MonteCarlo randomization as described by Guo & Thompson (1992)" & vbCrLf)
        sb.Append("and the 'U' test statistic described by Rousset and Raymond (1995)." & vbCrLf)
        sb.Append(vbCrLf)
        sb.Append("Interpretation: If the p-value is small, there is a deficiency of heterozygotes - " & vbCrLf)
        sb.Append("which may be because there is one or more null alleles at the locus." & vbCrLf)
        sb.Append(vbCrLf)
        sb.Append("NRandomizations = " & NRandomizations & vbCrLf)
        sb.Append(vbCrLf)
        sb.Append(vbCrLf)
        sb.Append(PopLocusTableString)
        sb.Append(vbCrLf)
        sb.Append(vbCrLf)

        sb.Append("Rousset F and M Raymond (1995) Testing heterozygote excess and deficiency. Genetics 140:1413-1419." & vbCrLf)
        sb.Append("Guo SW and EA Thompson (1992) Performing the exact test of Hardy-Weinberg proportions for multiple alleles. Biometrics 48:361-372." & vbCrLf)
        Return sb.ToString
    End Function

End Class
