Public Class GenotypesInSamples_WithNulls
    Inherits CGenotypesInSamples

    Private mNullPresent() As Boolean
    ' Allele freqs adjusted for the fact that we may have some null alleles floating around in the samples. Therefore we need to estimate allele frequencies only over those loci which lack null alleles.
    Public AlleleFrequenciesNullAdjusted(,,) As Double      '(Pop, loc, Allele)
    Public NullFrequency(,) As Double      '(Pop, locus)
    Public BetaEstimated(,) As Double           'beta is the probability that 2 alleles are drawn at random from the same gene pool - inbreeding among individuals - autocorrelation of alleles within an individual

    Public Property NullPresent() As Boolean()
        Get
            ' Lazily sized to NLoci with every entry False, so by default no locus is treated
            ' as having a null allele.
            If mNullPresent Is Nothing Then
                ReDim mNullPresent(NLoci - 1)
            End If
            NullPresent = mNullPresent
        End Get
        Set(ByVal Value As Boolean())
            mNullPresent = Value
        End Set
    End Property

    ''' <summary>
    ''' For loci without nulls the observed frequencies are copied, the null frequency is 0 and
    ''' BetaEstimated stays 0. The returned array is the NullFrequency field itself.
    ''' </summary>
    Public Function EstimateNullAlleleFrequencies_EM() As Double(,)
        ' Pr{2 haps drawn from same pop are identical by descent} = Beta - probability of drawing two alleles identical by descent if sampled from the same population
        '       = 1 - pr{ 2 alleles in same indiv are identical by descent }
        Dim Locus, Allele, Allele1, Allele2 As Integer
        Dim Count(,), NullCount, NAllelesAtLocus As Integer
        Dim p(), pp() As Double, pn As Double
        Dim BestLogLikelihood, LogLikelihood, BestPn As Double
        Dim BetaTemp As Double, BestBeta As Double
        Dim i, Pop, k As Integer
        Dim NumIterations As Integer

        NumIterations = 100

        ReDim AlleleFrequenciesNullAdjusted(NPops - 1, NLoci - 1, MaxNAlleles - 1)
        ReDim NullFrequency(NPops - 1, NLoci - 1)
        ReDim BetaEstimated(NPops - 1, NLoci - 1)

        For Locus = 0 To NLoci - 1
            If NullPresent(Locus) = False Then
                For Pop = 0 To NPops - 1
                    For Allele = 0 To NAlleles(Locus) - 1
                        AlleleFrequenciesNullAdjusted(Pop, Locus, Allele) = Me.mAlleleFrequencies(Pop, Locus, Allele)
                    Next Allele
                    NullFrequency(Pop, Locus) = 0
                Next Pop
            Else
                NAllelesAtLocus = Me.NAlleles(Locus)
                For Pop = 0 To NPops - 1
                    ' The EM routine takes the number of alleles from p.Length, so this sizing
                    ' sets it.
                    ReDim p(NAllelesAtLocus - 1)
                    ReDim pp(NAllelesAtLocus - 1)
                    NullCount = 0
                    ReDim Count(NAllelesAtLocus - 1, NAllelesAtLocus - 1)
                    For i = 0 To NIndsPerPop(Pop) - 1
                        Allele1 = Me.mGenotypes(Pop, i, Locus, 0)
                        Allele2 = Me.mGenotypes(Pop, i, Locus, 1)
                        ' A -1 in either allele makes the whole individual missing, modelled
                        ' as a possible null homozygote.
                        If Allele1 = -1 Or Allele2 = -1 Then
                            NullCount += 1
                        Else
                            ' Genotypes are stored only in the upper triangle Count(low,
                            ' high). Both the EM and the likelihood read only entries with a
                            ' <= b.
                            If Allele2 < Allele1 Then
                                Call SwapIntegers(Allele1, Allele2)
                            End If
                            Count(Allele1, Allele2) += 1
                        End If
                    Next i
                    BestLogLikelihood = -999999
                    BestPn = -1
                    For k = 0 To NumIterations - 1
                        Call EstimateNullAlleleFrequencyForPopLocus_EM(NIndsPerPop(Pop), Count, NullCount, p, pn, BetaTemp)
                        LogLikelihood = LogLikelihoodAlleleFrequencies(Count, NullCount, p, pn, BetaTemp)
                        ' A run scoring exactly 0 is skipped, as with no counts and no missing
                        ' individuals. If every run is skipped or scores below -999999, BestPn
                        ' stays -1 and error 9999 is raised below.
                        If LogLikelihood <> 0 Then
                            If LogLikelihood > BestLogLikelihood Then
                                BestLogLikelihood = LogLikelihood
                                BestPn = pn
                                BestBeta = BetaTemp
                                For Allele = 0 To NAllelesAtLocus - 1
                                    ' Copied element by element because the next run replaces
                                    ' p with a new array.
                                    pp(Allele) = p(Allele)
                                Next Allele
                            End If
                        End If
                    Next k
                    For Allele = 0 To NAlleles(Locus) - 1
                        AlleleFrequenciesNullAdjusted(Pop, Locus, Allele) = pp(Allele)
                    Next Allele
                    NullFrequency(Pop, Locus) = BestPn
                    If NullFrequency(Pop, Locus) = -1 Then Err.Raise(9999)
                    BetaEstimated(Pop, Locus) = BestBeta
                Next Pop
            End If
        Next Locus

        EstimateNullAlleleFrequencies_EM = NullFrequency
    End Function

    Public Function AlleleFrequenciesToStringWithNulls() As String
        Dim Locus, Allele, Pop, NameFieldLen As Integer
        Dim s As New System.Text.StringBuilder
        Const DoublePrecision As String = "0.000"

        'Find the max name length
        NameFieldLen = 0
        For Pop = 0 To NPops - 1
            If Len(Me.PopIDs(Pop)) > NameFieldLen Then
                NameFieldLen = Len(Me.PopIDs(Pop))
            End If
        Next Pop
        For Locus = 0 To NLoci - 1
            If Len(Me.LocusIDs(Locus)) > NameFieldLen Then
                NameFieldLen = Len(Me.LocusIDs(Locus))
            End If
        Next Locus

        For Locus = 0 To NLoci - 1
            s.Append(Me.LocusIDs(Locus) & vbCrLf)
            s.Append(Space(NameFieldLen))
            s.Append(Space(4))
            ' This reads the field, not the property. The array exists only after NullPresent
            ' was set or read, for example by EstimateNullAlleleFrequencies_EM.
            If Me.mNullPresent(Locus) = True Then
                s.Append("NULL ")
                s.Append(Space(2))
            End If
            For Allele = 0 To NAlleles(Locus) - 1
                ' Padding to 5 matches the five characters of "0.000" for frequencies from 0
                ' to 1. "NULL " plus 2 spaces matches a null value and its gap, so the columns
                ' line up.
                s.Append(CStr(Me.AlleleIDs(Locus, Allele)).PadRight(5))
                If Allele < Me.NAlleles(Locus) - 1 Then s.Append(Space(2))
            Next Allele

            s.Append(vbCrLf)
            For Pop = 0 To NPops - 1
                s.Append(Me.PopIDs(Pop).PadRight(NameFieldLen))
                s.Append(Space(4))
                If Me.mNullPresent(Locus) = True Then
                    s.Append(Format(NullFrequency(Pop, Locus), DoublePrecision))
                    s.Append(Space(2))
                End If
                For Allele = 0 To NAlleles(Locus) - 1
                    s.Append(Format(Me.AlleleFrequenciesNullAdjusted(Pop, Locus, Allele), DoublePrecision))
                    If Allele < Me.NAlleles(Locus) - 1 Then s.Append(Space(2))
                Next Allele

                s.Append(vbCrLf)
            Next Pop

            ' Each population row already ends its line, so this leaves two blank lines
            ' between loci and none after the last.
            If Locus < Me.NLoci - 1 Then s.Append(vbCrLf & vbCrLf)
        Next Locus

        AlleleFrequenciesToStringWithNulls = s.ToString
    End Function

    ''' <summary>
    ''' Replaces p with a new array of the same length and returns the converged p, pn and beta
    ''' through the ByRef arguments.
    ''' </summary>
    Public Sub EstimateNullAlleleFrequencyForPopLocus_EM(ByVal NInds As Integer, ByVal Counts(,) As Integer, ByVal nmm As Integer, ByRef p() As Double, ByRef pn As Double, ByRef beta As Double)
        'nmm = number of missing - individual not genotyped, van Oosterhour 2004, 4.2
        'Beta is the Probability that alleles drawn from the same individual or same sub-pop are identical. It is the probability that 2 genes drawn from the same pop are identical because they came from the same individual (or a sub-population)
        'Pr{ 2 genes drawn from same individual are identical} = theta* = ( Ne*theta )/(1 + Ne*theta) - the fraction of the time we would expect two genes drawn from the global population to come from the same individual
        'Beta = (Pr{ 2 genes from same ind are identical} + Pr{2 genes from different individuals are identical by descent}) = theta**
        'Theta** = theta*  + (theta)/(1+theta)
        'therefore theta = m*Ne*theta/(1 + m*Ne*theta)
        'beta = m*Ne*theta/(1 + m*Ne*theta) + (1 - m*Ne*theta/(1 + m*Ne*theta))*M*Ne*theta/(1 + m*Ne*theta)
        'beta = ((theta+beta)*m*Ne*theta)/(1 + m*Ne*theta)
        'beta + beta^2*m*Ne*theta + beta*m*Ne*theta = (theta + beta)*m*Ne*theta
        'beta*(1+m*Ne*theta) + beta^2*m*Ne*theta = theta*(1+m*Ne*theta)
        'beta = theta(1+m*Ne*theta)/(1 + m*Ne*theta + beta*m*Ne*theta)
        'beta = ((Ne*theta)*(1+m*Ne*theta))/(1 + m*Ne*theta)^2
        Dim numberOfComponents As Integer = p.Length
        Dim a, b, c, HeterozygoteCount As Integer
        Dim s, Improvement As Double
        ReDim p(numberOfComponents - 1)
        Dim n() As Double
        ReDim n(numberOfComponents - 1)
        Dim Beta1 As Double
        Dim temp As Double
        Dim Stick() As Double

        Stick = RandomNumbers.BrokenStickNumbers(numberOfComponents + 1)      'break stick into numberOfComponents+1 pieces. The last will be pn
        For a = 0 To numberOfComponents - 1
            p(a) = Stick(a)
        Next a
        pn = Stick(numberOfComponents)
        beta = 0.1 * RandomNumbers.RandomDouble
        Do
            'compute conditional expectations of number of missing alleles
            For a = 0 To numberOfComponents - 1
                c = Counts(a, a)
                temp = p(a)
                ' An observed a/a is either a/a (p²) or a/null (2·p·pn), so its expected
                ' copies of a are 2c(p + pn)/(p + 2pn). For example, p = 0.3, pn = 0.1 and c =
                ' 10 give 16.
                If temp + 2 * pn > 0 Then
                    n(a) = 2 * c * (temp + pn) / (temp + 2 * pn)
                End If
                For b = 0 To numberOfComponents - 1
                    If a <> b Then
                        If a < b Then HeterozygoteCount = Counts(a, b)
                        If b < a Then HeterozygoteCount = Counts(b, a)
                        n(a) = n(a) + HeterozygoteCount
                    End If
                Next b
                ' The denominator is (1 - beta)·pn² + beta, the probability of a missing
                ' genotype in LogLikelihoodAlleleFrequencies. When it is 0 the term is
                ' skipped.
                If beta + pn ^ 2 - beta * pn ^ 2 > 0 Then
                    n(a) = n(a) + (2 * nmm) * beta / (beta + pn ^ 2 - beta * pn ^ 2) * temp
                End If
                n(a) = n(a) / (2 * NInds)     'ratio of expected to observed allele frequency
            Next a
            'maximize log-likelihood for nmm
            s = 0
            For a = 0 To numberOfComponents - 1
                c = Counts(a, a)
                temp = p(a)
                If temp + 2 * pn > 0 Then
                    ' Of c observed a/a, the share 2pn/(p + 2pn) are a/null, each carrying one
                    ' null copy.
                    s = s + c * (2 * pn) / (temp + 2 * pn)
                End If
            Next a
            If beta + pn ^ 2 - beta * pn ^ 2 > 0 Then
                ' With beta = 0 this adds 2·nmm, so every missing individual counts as two
                ' null copies.
                s = s + ((2 * nmm) * ((1 - beta) * pn ^ 2 + beta * pn)) / (beta + pn ^ 2 - beta * pn ^ 2)       'note that if nmm = 0, then s is unaffected
            End If
            s = s / (2 * NInds)
            If s < 0 Then Err.Raise(9999)
            If s > 1 Then Err.Raise(9999)
            If Double.IsNaN(s) Then Err.Raise(9999)
            If beta + pn ^ 2 - beta * pn ^ 2 > 0 Then
                ' With nmm = 0, Beta1 is 0, so beta drops to 0 after the first pass. Beta1
                ' also stays 0 when the denominator is 0.
                Beta1 = (nmm / NInds * beta) / (beta + pn ^ 2 - beta * pn ^ 2)
            End If
            If Double.IsNaN(beta) Then Err.Raise(9999)
            ' There is no iteration limit. The loop ends only when the summed absolute change
            ' in p, pn and beta falls to 1e-8 or below.
            Improvement = 0
            ' All new values are computed from the old p, pn and beta before any is replaced.
            ' n is cleared because the homozygote term only assigns when its guard holds, so a
            ' stale value would otherwise carry over.
            For a = 0 To numberOfComponents - 1
                Improvement = Improvement + Math.Abs(p(a) - n(a))
                p(a) = n(a)
                n(a) = 0
            Next a
            Improvement = Improvement + Math.Abs(pn - s)
            pn = s
            s = 0
            Improvement = Improvement + Math.Abs(beta - Beta1)
            beta = Beta1
            Beta1 = 0
        Loop While Improvement > 0.00000001
    End Sub

    ''' <summary>
    ''' Homozygote probability is (1 - beta)(p² + 2·p·pn), heterozygote (1 - beta)·2·p_a·p_b,
    ''' and missing (1 - beta)·pn² + beta. An observed class with probability 0 raises 9999
    ''' instead of taking log(0).
    ''' </summary>
    Public Function LogLikelihoodAlleleFrequencies(ByVal Counts(,) As Integer, ByVal nmm As Integer, ByVal p() As Double, ByVal pn As Double, ByVal beta As Double) As Object
        Dim numberOfComponents As Integer = p.Length
        Dim a, b As Integer
        Dim LogLikelihood As Double
        For a = 0 To numberOfComponents - 1
            For b = a To numberOfComponents - 1
                If Counts(a, b) > 0 Then
                    If a = b Then
                        Dim t As Double
                        t = ((1 - beta) * p(a) ^ 2 + (1 - beta) * 2 * p(a) * pn)
                        If t = 0 And Counts(a, b) > 0 Then Err.Raise(9999)
                        LogLikelihood += Counts(a, b) * Math.Log(t)
                        If Double.IsNaN(LogLikelihood) Then Err.Raise(9999)
                    End If
                    If a <> b Then
                        Dim t As Double
                        t = (1 - beta) * 2 * p(a) * p(b)
                        If t = 0 And Counts(a, b) > 0 Then Err.Raise(9999)
                        LogLikelihood += Counts(a, b) * Math.Log(t)
                        If Double.IsNaN(LogLikelihood) Then Err.Raise(9999)
                    End If
                End If
            Next b
        Next a

        If nmm > 0 Then
            Dim t As Double
            t = (1 - beta) * pn ^ 2 + beta
            If t = 0 Then Err.Raise(9999)
            LogLikelihood += nmm * Math.Log(t)
        End If
        If Double.IsNaN(LogLikelihood) Then Err.Raise(9999)
        LogLikelihoodAlleleFrequencies = LogLikelihood
    End Function

    Public Sub CalculateListOfGenotypeCounts()
    End Sub
End Class
