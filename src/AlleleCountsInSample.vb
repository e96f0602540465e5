''' <summary>
''' Holds allele counts per locus for one sample in AlleleCounts(locus, allele) and derives allele
''' numbers, sample sizes, frequencies and the largest allele number from those counts on demand.
''' The counts come either from SampleAllelesFromBrokenStickFrequencies, which draws them at random,
''' or from a caller that fills AlleleCounts and NLoci directly. Each getter computes its value on
''' first read. AlleleFrequencies runs CalculateAlleleFrequencies, which reads NAlleles, SampleSizes
''' and MaxNAlleles, and these may in turn run CountAlleles or CalculateSampleSizes. The getters
''' only check for Nothing or a flag, so cached results stay as they are when AlleleCounts is
''' changed later, except where the sampling routine resets them.
''' </summary>
Public Class AlleleCountsInSample
	Public ID As String
	Public NLoci As Integer
	Public LocusIDs() As String
	Public AlleleCounts(,) As Integer
	Dim mMaxNAlleles As Integer
	Dim mAlleleFrequencies(,) As Double
	Dim mAlleleIDs(,) As String
	Dim mNAlleles() As Integer
	Dim mSampleSizes() As Integer
	Protected mblnCalculatedGlobalAlleleCounts As Boolean
	Protected mblnCalculatedSampleSizes As Boolean
	Protected mblnCalculatedAlleleFrequencies As Boolean
	Protected mblnAlleleCountsPresent As Boolean

	''' <summary>
	''' Keeps the caller's N and NaPerLocus arrays as the sample sizes and allele numbers. For each
	''' locus it then draws N(l) alleles with RandomNumberDistribution over
	''' BrokenStickNumbers(NaPerLocus(l)), adding one to the drawn allele's count each time.
	''' </summary>
	Public Sub SampleAllelesFromBrokenStickFrequencies(ByVal Nl As Integer, ByVal N() As Integer, ByVal NaPerLocus() As Integer)
		Dim l As Integer, a As Integer, x() As Double
		Dim i As Integer

		NLoci = Nl
		mNAlleles = NaPerLocus
		mSampleSizes = N

		mMaxNAlleles = 0
		For l = 0 To NLoci - 1
			If mNAlleles(l) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(l)
		Next l

		ReDim AlleleCounts(NLoci, mMaxNAlleles)
		For l = 0 To NLoci - 1
			x = BrokenStickNumbers(mNAlleles(l))
			For i = 0 To mSampleSizes(l) - 1
				a = RandomNumberDistribution(x)
				AlleleCounts(l, a) += 1
			Next i
		Next l

		' Sample sizes are already known from N, but frequencies must be recomputed from the new
		' counts on the next read.
		mblnCalculatedGlobalAlleleCounts = False
		mblnCalculatedSampleSizes = True
		mblnCalculatedAlleleFrequencies = False
		mblnAlleleCountsPresent = True
	End Sub

	Public ReadOnly Property AlleleCountsPresent() As Boolean
		Get
			AlleleCountsPresent = mblnAlleleCountsPresent
		End Get
	End Property

	Public Property NAlleles() As Integer()
		Get
			If mNAlleles Is Nothing Then CountAlleles()
			Return mNAlleles
		End Get
		Set(ByVal Value As Integer())
			mNAlleles = Value
		End Set
	End Property

	Public Sub CalculateSampleSizes()
		Dim l As Integer, i As Integer

		If AlleleCounts Is Nothing Then Err.Raise(9999)

		' Each locus's sample size is the total of its allele counts.
		ReDim mSampleSizes(NLoci - 1)
		For l = 0 To NLoci - 1
			For i = 0 To AlleleCounts.GetUpperBound(1)
				mSampleSizes(l) += AlleleCounts(l, i)
			Next i
		Next l
		mblnCalculatedSampleSizes = True
	End Sub

	Public Property AlleleFrequencies() As Double(,)
		Get
			If Not mblnCalculatedAlleleFrequencies Then CalculateAlleleFrequencies()
			Return mAlleleFrequencies
		End Get
		Set(ByVal Value As Double(,))
			mAlleleFrequencies = Value
			mblnCalculatedAlleleFrequencies = True
		End Set
	End Property

	Public Property AlleleIDs() As String(,)
		Get
			Return mAlleleIDs
		End Get
		Set(ByVal Value As String(,))
			mAlleleIDs = Value
		End Set
	End Property

	Property SampleSizes() As Integer()
		Get
			If mSampleSizes Is Nothing Then CalculateSampleSizes()
			Return mSampleSizes
		End Get
		Set(ByVal Value As Integer())
			mSampleSizes = Value
		End Set
	End Property

	''' <summary>
	''' Counts the columns with a nonzero count for each locus, then raises 9999 if a nonzero column
	''' lies at or past that number. For example, counts 3,0,2 give 2 alleles, but index 2 is
	''' nonzero, so this raises. The alleles must fill the first columns without gaps.
	''' </summary>
	Public Sub CountAlleles()
		'  This sub returns an error message if something is wrong.
		Dim l As Integer, i As Integer

		If AlleleCounts Is Nothing Then Err.Raise(9999)

		ReDim mNAlleles(NLoci - 1)
		For l = 0 To NLoci - 1
			For i = 0 To AlleleCounts.GetUpperBound(1)
				If AlleleCounts(l, i) > 0 Then mNAlleles(l) += 1
			Next i
			'  Checa se o índice da maior ocorrência de alelos é consistente com o NAlleles
			For i = 0 To AlleleCounts.GetUpperBound(1)
				If AlleleCounts(l, i) > 0 And i > mNAlleles(l) - 1 Then Err.Raise(9999)
			Next i
		Next l
	End Sub

	Private Sub CalculateAlleleFrequencies()
		Dim l As Integer, a As Integer
		Dim pa As Double, SumPa As Double

		ReDim mAlleleFrequencies(NLoci - 1, MaxNAlleles - 1)
		For l = 0 To NLoci - 1
			SumPa = 0.0#
			For a = 0 To NAlleles(l) - 1
				pa = AlleleCounts(l, a) / SampleSizes(l)
				mAlleleFrequencies(l, a) = pa
				SumPa += pa
			Next a
			' The tolerance absorbs rounding. The sum falls outside it when SampleSizes(l) differs
			' from the row total: counts 3 and 1 with a set size of 5 sum to 0.8.
			If SumPa < 0.9999 Or SumPa > 1.00001 Then Err.Raise(9999, , "Object: AlleleCountsInPops" & vbCrLf & "Problem: Allele frequencies don't sum to 1.0.")
		Next l
		mblnCalculatedAlleleFrequencies = True
	End Sub

	Property MaxNAlleles() As Integer
		Get
			Dim i As Integer
			' Zero means not yet known, so the maximum is taken from NAlleles, which may itself
			' run CountAlleles.
			If mMaxNAlleles = 0 Then
				For i = 0 To NLoci - 1
					If NAlleles(i) > mMaxNAlleles Then mMaxNAlleles = NAlleles(i)
				Next i
			End If
			Return mMaxNAlleles
		End Get
		Set(ByVal Value As Integer)
			mMaxNAlleles = Value
		End Set
	End Property

End Class
