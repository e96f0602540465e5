''' <summary>
''' Genotype sample in which a locus may carry an undetectable allele. An individual homozygous for
''' it shows as missing, and a carrier of one copy shows as homozygous for its other allele.
''' </summary>
Public Class GenotypesInSample_WithNulls
  Inherits CGenotypesInSample

  Private mNullPresent() As Boolean
  Public AlleleFrequenciesNullAdjusted(,) As Double
  Public NullFrequency() As Double
  Public NullFrequencyParametric() As Double
  Public BetaEstimated() As Double
  Public BetaParametric() As Double

  Public Property NullPresent() As Boolean()
    Get
      ' Allocated on first read as all False, so every locus counts as null-free until set. The
      ' size comes from NLoci at that moment and is not adjusted later.
      If mNullPresent Is Nothing Then
        ReDim mNullPresent(NLoci - 1)
      End If
      Return mNullPresent
    End Get
    Set(ByVal Value As Boolean())
      mNullPresent = Value
    End Set
  End Property

  ''' <summary>
  ''' Picks an allele index by cumulative frequency. The non-null frequencies sum to 1 minus the
  ''' null frequency, so an r beyond their total returns -1 for the null: with 0.3 and 0.5, r = 0.9
  ''' gives -1.
  ''' </summary>
  Public Function DrawRandomAllele(ByVal locus As Integer) As Integer
    Dim allele As Integer
    Dim r As Double = RandomNumbers.RandomDouble()
    Dim sum As Double = 0
    Dim Found As Boolean = False

    For allele = 0 To NAlleles(locus) - 1
      sum += Me.AlleleFrequenciesNullAdjusted(locus, allele)
      If sum >= r Then
        Found = True
        Exit For
      End If
    Next allele

    ' If the loop ends without a hit, allele holds NAlleles(locus), which is not a valid index;
    ' hence the -1.
    If Not Found Then
      allele = -1
    End If

    Return allele
  End Function


  ''' <summary>
  ''' For loci marked in NullPresent, fits null frequency, allele frequencies and beta by EM from
  ''' 100 random starts and keeps the start with the highest log-likelihood. Other loci copy their
  ''' frequencies, with null frequency 0.
  ''' </summary>
  Public Function EstimateNullAlleleFrequencies_EM() As Double()
    Const NumberOfUnsuccessfullRunsAllowed As Integer = 100
    ReDim AlleleFrequenciesNullAdjusted(NLoci - 1, MaxNAlleles - 1)
    ReDim NullFrequency(NLoci - 1)
    ReDim BetaEstimated(NLoci - 1)

    Dim Allele As Integer
    Dim counts(,) As Integer
    Dim Ncomponents As Integer
    Dim NumberMissing As Integer
    Dim i, j, l As Integer
    Dim run As Integer
    Dim BestBeta As Double
    Dim BestLogL As Double
    Dim RunLogL As Double

    Dim SpF(), BestSpF(), SpFn As Double 'sample population frequencies

    Dim Beta, BestNullFrequency As Double 'Beta - probability as defined by Dempster et al. 1977

    For j = 0 To NLoci - 1
      If Not NullPresent(j) Then
        For i = 0 To NAlleles(j) - 1
          Me.AlleleFrequenciesNullAdjusted(j, i) = AlleleFrequencies(j, i)
        Next
        NullFrequency(j) = 0
      End If

      If NullPresent(j) Then

        Ncomponents = NAlleles(j)

        ' The EM routine takes the number of alleles from SpF's length, so SpF must be sized
        ' before each call.
        ReDim SpF(Ncomponents - 1)
        ReDim BestSpF(Ncomponents - 1)

        ReDim counts(Ncomponents - 1, Ncomponents - 1)
        For i = 0 To Ncomponents - 1
          For l = 0 To Ncomponents - 1
            counts(i, l) = GenotypeCounts(j, i, l)
          Next
        Next

        ' Individuals in no typed genotype class count as missing. Only the upper triangle is
        ' read, since each genotype is stored once at (i, l) with i <= l. With 50 individuals and
        ' 44 typed, 6 are missing.
        NumberMissing = NInds
        For i = 0 To Ncomponents - 1
          For l = i To Ncomponents - 1
            NumberMissing = NumberMissing - counts(i, l)
          Next
        Next

        ' BestNullFrequency starts at -1 as a marker. If no run is kept, it stays -1 and error 9999
        ' is raised after the loop.
        BestLogL = -999999
        BestNullFrequency = -1
        For run = 0 To NumberOfUnsuccessfullRunsAllowed - 1

          EstimateNullAlleleFrequencyForLocus_EM(counts, NumberMissing, SpF, SpFn, Beta)
          RunLogL = LogLikelihoodAlleleFrequencies(counts, NumberMissing, SpF, SpFn, Beta)

          If RunLogL <> 0 Then
            If RunLogL > BestLogL Then 'I choose max likelihood 
              BestLogL = RunLogL

              BestNullFrequency = SpFn
              BestBeta = Beta


              ' Copied value by value because the next run overwrites SpF.
              For Allele = 0 To Ncomponents - 1
                BestSpF(Allele) = SpF(Allele)
              Next Allele

            End If
          End If

        Next

        For Allele = 0 To NAlleles(j) - 1
          AlleleFrequenciesNullAdjusted(j, Allele) = BestSpF(Allele)
        Next

        NullFrequency(j) = BestNullFrequency
        If NullFrequency(j) = -1 Then Err.Raise(9999)
        BetaEstimated(j) = BestBeta
      End If
    Next
    Return NullFrequency
  End Function

  Public Function AlleleFrequenciesWithNullToString() As String
    Dim s As String
    Dim i, a As Integer
    Dim f As Double
    For i = 0 To NLoci - 1

      s = s & "Locus: " & LocusIDs(i) & vbCrLf

      If NullPresent(i) Then
        s = s & "NULL" & vbTab
        f = NullFrequency(i)
        s = s & Format(f, "0.0000") & vbCrLf
      End If

      For a = 0 To NAlleles(i) - 1
        s = s & CStr(AlleleIDs(i, a)) & vbTab

        f = AlleleFrequenciesNullAdjusted(i, a)

        ' A frequency of exactly 0 prints as "-".
        If f = 0 Then
          s = s & "-" & vbCrLf
        End If
        If f > 0 Then
          s = s & Format(f, "0.0000") & vbCrLf
        End If
      Next

      ' Blank line between loci, none after the last.
      If i < NLoci - 1 Then
        s = s & vbCrLf
        End If
    Next

    Return s

  End Function

  ''' <summary>
  ''' One EM fit from a random start. A genotype is missing either by chance (probability beta) or
  ''' because it is null homozygous, so P(missing) = beta + (1 - beta) pn^2. p must arrive with one
  ''' slot per allele; its contents are discarded.
  ''' </summary>
  Public Sub EstimateNullAlleleFrequencyForLocus_EM(ByVal Counts(,) As Integer, ByVal nmm As Integer, ByRef p() As Double, ByRef pn As Double, ByRef beta As Double)
    'p are the population frequencies that the function estimates
    'nmm - number individuals with missing genotype for a locus
    'beta - probability that nmm is a null allele as defined by Dempster et al. 1977 
    Dim mij As Integer
    Dim a, diff As Double
    Dim i, ic As Integer
    Dim Newp() As Double 'new population frequencies
    Dim Newpn As Double 'new null allele frequency
    Dim Newbeta As Double
    Dim numberOfComponents As Integer


    'nmm - number of individuals with missing data
    'p - population frequencies
    'pn - freq. of a null allele
    'Newp - New population frequencies
    'beta - probability that nmm is a null
    numberOfComponents = p.Length
    ReDim p(numberOfComponents - 1)
    ReDim Newp(numberOfComponents - 1)

    'calculate initial p's
    Dim DrawP() As Double = BrokenStickNumbers(numberOfComponents + 1) 'draw F's

    For i = 0 To numberOfComponents - 1
      p(i) = DrawP(i) 'use broken stick estimator for p
    Next
    ' The broken stick draw has one more value than there are alleles; the last value seeds the
    ' null frequency.
    pn = DrawP(numberOfComponents) 'pn set to a last draw from broken stick estimator
    beta = 0.1 * RandomDouble() 'beta is set to a random number from 0 - 10%

    'Iterations
    Do
      For i = 0 To numberOfComponents - 1
        'To fasten iterations I: some variables are renamed
        mij = Counts(i, i)
        ' An apparent i/i is either i/i or i/null. The expected copies of i per such individual
        ' are 2(p + pn)/(p + 2pn); for example, p = 0.3 and pn = 0.1 give 1.6.
        a = p(i)
        'new values for F's	
        Newp(i) = 2 * mij * (a + pn) / (a + 2 * pn) 'add number of true homozygotes
        'calculated from Hardy-Weinberg rule

        For ic = 0 To numberOfComponents - 1
          If i <> ic Then
            ' Heterozygote counts are read from the upper triangle, with the smaller index first.
            If i < ic Then mij = Counts(i, ic)
            If ic < i Then mij = Counts(ic, i)
            Newp(i) += mij 'add number of heterozygotes
          End If
        Next
        ' Missing individuals not explained by null homozygosity (posterior beta / P(missing))
        ' carry 2·p(i) expected copies of allele i each.
        Newp(i) += (2 * nmm) * beta / (beta + pn ^ 2 - beta * pn ^ 2) * a 'add a fraction of individuals with missing genotypes that are homozygotes
        'calculated from Hardy-Weinberg rule
        ' Denominators use all NInds individuals, missing ones included, since they carry allele
        ' copies too.
        Newp(i) = Newp(i) / (2 * NInds)
      Next i

      'calculate new pn
      Newpn = 0
      For i = 0 To numberOfComponents - 1
        mij = Counts(i, i)
        a = p(i)
        ' Each apparent i/i carries one null copy with posterior 2pn/(p + 2pn).
        Newpn += mij * (2 * pn) / (a + 2 * pn) 'add number of true null homozygotes
        'calculatedfrom Hardy-Weinberg rule

      Next
      ' A missing individual adds 2 null copies when null homozygous and 2·pn expected copies
      ' otherwise.
      Newpn += (2 * nmm) * ((1 - beta) * pn ^ 2 + beta * pn) / (beta + pn ^ 2 - beta * pn ^ 2) 'add fraction of individuals with missing 
      'genotype, which are null homozygotes
      'calculated from Hardy-Weinberg rule
      Newpn = Newpn / (2 * NInds)
      ' Expected fraction of all individuals missing for a reason other than null homozygosity.
      Newbeta = (nmm / NInds) * beta / (beta + pn ^ 2 - beta * pn ^ 2)

      ' All new values are computed from the old p, pn and beta before any update here. The loop
      ' has no iteration limit and stops once the summed absolute change is at most 1e-8.
      diff = 0
      For i = 0 To numberOfComponents - 1

        diff = diff + System.Math.Abs(p(i) - Newp(i)) 'calculate difference between old and new p's
        p(i) = Newp(i) 'update p's
        Newp(i) = 0
      Next

      diff = diff + System.Math.Abs(pn - Newpn) 'calculate difference between old and new pn
      pn = Newpn 'update pn
      Newpn = 0

      diff = diff + System.Math.Abs(beta - Newbeta) 'calculate difference between old and new beta
      beta = Newbeta 'update beta
      Newbeta = 0

    Loop While diff > 0.00000001

  End Sub

  ''' <summary>
  ''' Apparent i/i has probability (1 - beta)(p^2 + 2 p pn), i/j has (1 - beta) 2 p(i) p(j), and
  ''' missing has beta + (1 - beta) pn^2. Classes with zero count are skipped, so only a zero
  ''' probability for an observed class raises error 9999, as does a NaN total.
  ''' </summary>
  Public Function LogLikelihoodAlleleFrequencies(ByVal Counts(,) As Integer, ByVal nmm As Integer, ByVal p() As Double, ByVal pn As Double, ByVal beta As Double)
    'counting the part applicable to the null allele with missing genotypes
    'beta - probability that nmm is a null
    Dim i, ic As Integer
    Dim l As Double
    Dim numberOfComponents As Integer
    Dim a, b As Double


    numberOfComponents = p.Length
    l = 0

    For i = 0 To numberOfComponents - 1
      For ic = i To numberOfComponents - 1

        If Counts(i, ic) > 0 Then
          If i = ic Then
            a = (1 - beta) * p(i) ^ 2 + (1 - beta) * 2 * p(i) * pn 'homozygots
            If (a = 0) And (Counts(i, ic) > 0) Then Err.Raise(9999)
            l = l + Counts(i, ic) * Math.Log(a)

          End If
          If i <> ic Then
            b = (1 - beta) * 2 * p(i) * p(ic) 'heterozygous   
            If (b = 0) And (Counts(i, ic) > 0) Then Err.Raise(9999)
            l = l + Counts(i, ic) * Math.Log(b)
          End If
        End If

      Next
    Next

    'add the part with which counts the individuals with missing data
    a = ((1 - beta) * (pn ^ 2) + beta)
    If (a = 0) And (nmm > 0) Then
      Err.Raise(9999)

    End If
    l = l + nmm * Math.Log(a)


    If System.Double.IsNaN(l) Then
      Err.Raise(9999)

    End If


    Return l

  End Function

  Public Sub CalculateListOfGenotypeCounts()
  End Sub

  Public Sub SimulateGenotypesFromBrokenStickAlleleFrequenices_WithNullAllele(ByVal mmNInds As Integer, ByVal mmNLoci As Integer, ByVal mmNAlleles As Integer, ByVal MissingDataRate As Double)
    Dim FirstAllele As Integer
    Dim NullAllele As Integer
    Dim SecondAllele As Integer
    Dim c As Integer
    Dim i, j, a As Integer

    ' The top allele index, mmNAlleles - 1, becomes the null, so the visible allele count per
    ' locus drops by one.
    SimulateGenotypesFromBrokenStickFrequencies(mmNInds, mmNLoci, mmNAlleles, False)

    For j = 0 To NLoci - 1
      NAlleles(j) = mmNAlleles - 1
    Next
    MaxNAlleles = mmNAlleles - 1
    ReDim AlleleFrequenciesParametric(NLoci - 1, MaxNAlleles - 1)
    ReDim NullFrequencyParametric(NLoci - 1)
    ReDim BetaParametric(NLoci - 1)

    NullAllele = mmNAlleles - 1

    For j = 0 To mmNLoci - 1
      c = 0
      For i = 0 To mmNInds - 1
        ' Each genotype is masked with probability MissingDataRate, and the masked fraction is the
        ' true beta: 5 of 100 gives 0.05.
        If RandomDouble() < MissingDataRate Then
          c = c + 1
          Genotypes(i, j, 0) = -1
          Genotypes(i, j, 1) = -1
        End If
      Next
      BetaParametric(j) = c / mmNInds
    Next


    ' True frequencies are taken after masking but before recoding, while null copies are still
    ' distinct. c counts unmasked allele copies, null included, so the visible and null
    ' frequencies sum to 1.
    For j = 0 To mmNLoci - 1
      c = 0
      For i = 0 To mmNInds - 1
        FirstAllele = Genotypes(i, j, 0)
        SecondAllele = Genotypes(i, j, 1)

        If Not FirstAllele = -1 Then

          If FirstAllele = NullAllele Then
            NullFrequencyParametric(j) += 1
          End If
          If Not FirstAllele = NullAllele Then
            AlleleFrequenciesParametric(j, FirstAllele) += 1
          End If
          c += 1
        End If


        If Not SecondAllele = -1 Then

          If SecondAllele = NullAllele Then
            NullFrequencyParametric(j) += 1
          End If
          If Not SecondAllele = NullAllele Then
            AlleleFrequenciesParametric(j, SecondAllele) += 1
          End If

          c += 1
        End If
      Next
      For a = 0 To NAlleles(j) - 1
        AlleleFrequenciesParametric(j, a) = AlleleFrequenciesParametric(j, a) / c
      Next a

      NullFrequencyParametric(j) = NullFrequencyParametric(j) / c

    Next j

    For i = 0 To mmNInds - 1
      For j = 0 To mmNLoci - 1
        FirstAllele = Genotypes(i, j, 0)
        SecondAllele = Genotypes(i, j, 1)

        ' Recodes to what typing shows: null/null becomes missing and x/null becomes x/x. Masked
        ' genotypes stay as they are.
        If FirstAllele = -1 And SecondAllele = -1 Then
          'do nothing
          Continue For
        End If
        If FirstAllele = NullAllele And SecondAllele = NullAllele Then
          Genotypes(i, j, 0) = -1
          Genotypes(i, j, 1) = -1
        Else
          If FirstAllele = NullAllele Then
            Genotypes(i, j, 0) = SecondAllele
          End If
          If SecondAllele = NullAllele Then
            Genotypes(i, j, 1) = FirstAllele
          End If
        End If
      Next
    Next

    ' Runs after recoding, so it reads the recoded genotypes.
    CalculateCountsFrequenciesSampleSizes()

  End Sub
End Class
