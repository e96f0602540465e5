Public Module PopulationGenetics

    ''' <summary>
    ''' This function calculates the probability of ending up in observed genotype given that the
    ''' individual has latent, true genotypes w and x.  The latent genotypes are each
    ''' individuals true genotype before any read errors were incurred.  The genotypes and the
    ''' read error model are given by:
    '''     Latent                      Observed
    '''     GenotypeS        w              x          u             v
    '''             (w,x), w,x = 1,...,k  w,  x  u with prob. 1-eps1  v with prob. eps2/(k-1)
    '''                     u without u=w (k-1 possible choices)
    '''                     or x
    ''' </summary>
    Public Function PObsGenotypeFromLatent_Wang(ByVal w As Int32, ByVal x As Int32, ByVal u As Int32, ByVal v As Int32, _
                                                ByVal k As Int32, ByVal e1 As Double, ByVal e2 As Double) As Double
        ' Both genotypes are unordered. Sorting each pair makes (2,1) and (1,2) the same case.
        Dim ood As Int32
        If w > x Then Call SwapIntegers(w, x)
        If u > v Then Call SwapIntegers(u, v)
        ' ood is 1 for a homozygous observation. (2 - ood) counts the two allele orders that give
        ' a heterozygous one.
        If u = v Then
            ood = 1
        Else
            ood = 0
        End If
        '---Wang error rate model
        Dim eps1 As Double = e1 / (1 + e1)
        ' An error turns an allele into one of the other k - 1 alleles with equal chance, so k
        ' must be at least 2.
        Dim eps2 As Double = e2 / (k - 1)
        ' Debug.Assert checks run only in debug builds.
        Debug.Assert(w >= 0)
        Debug.Assert(x >= 0)
        Debug.Assert(u >= 0)
        Debug.Assert(v >= 0)
        Dim p As Double
        If w <> x Then
            If u = w And v = x Then
                p = (1 - e2) ^ 2 + eps2 ^ 2 - 2 * eps1 * (1 - e2 - eps2) ^ 2
                Debug.Assert(p >= 0 And p <= 1)
                Return p
            ElseIf ((u = v) And (u = w)) Or ((u = v) And (u = x)) Then
                p = eps2 * (1 - e2) + eps1 * (1 - e2 - eps2) ^ 2
                Debug.Assert(p >= 0 And p <= 1)
                Return p
            ElseIf ((u <> w) And (u <> x)) And ((v <> w) And (v <> x)) Then
                p = (2 - ood) * eps2 ^ 2
                Debug.Assert(p >= 0 And p <= 1)
                Return p
            Else
                ' Remaining heterozygous case: exactly one observed allele belongs to the latent
                ' genotype.
                p = (eps2 * (1 - e2 + eps2))
                If p < 0 Then Err.Raise(9999)
                Return p
            End If
        Else
            If w = x Then
                If u = v And u = w Then
                    p = (1 - e2) ^ 2
                    Debug.Assert(p >= 0 And p <= 1)
                    Return p
                ElseIf (u = w) And (v <> w) Or (v = w) And (u <> w) Then
                    p = 2 * eps2 * (1 - e2)
                    Debug.Assert(p >= 0 And p <= 1)
                    Return p
                ElseIf (u <> w) And (v <> w) Then
                    p = (2 - ood) * eps2 ^ 2
                    Debug.Assert(p >= 0 And p <= 1)
                    Return p
                Else
                    Err.Raise(9999)
                End If
            End If
        End If
    End Function

    '------introduce genetic drift to the frequency by resampling with replacement
    Public Sub GeneticDrift(ByRef f() As Double, ByVal n As Int32)
        Dim i, j As Int32
        ' Each of n draws picks an allele with probability f, and f is then replaced by the drawn
        ' counts over n. With f = {0.5, 0.5}, n = 4 and three draws of allele 0, f becomes {0.75,
        ' 0.25}. n must be positive; with n = 0 every entry becomes NaN.
        Dim k As Int32 = f.GetUpperBound(0) + 1
        Dim temp(k - 1) As Double
        For j = 1 To n
            i = RandomNumberDistribution(f)
            temp(i) += 1
        Next j
        For j = 0 To k - 1
            f(j) = temp(j) / n
        Next j
    End Sub


    ''' <summary>
    ''' Function NAllelesSharedBetweenGenotypes returns the number of alleles shared between two
    ''' genotypes as a1a2 and a3a4.
    ''' </summary>
    ''' <param name="a1">First allele of genotype 1</param>
    ''' <param name="a2">Second allele of genotype 1</param>
    ''' <param name="a3">First allele of genotype 2</param>
    ''' <param name="a4">Second allele of genotype 2</param>
    Public Function NAllelesSharedBetweenGenotypes(ByVal a1 As Int32, ByVal a2 As Int32, _
        ByVal a3 As Int32, ByVal a4 As Int32) As Int32

        ' (1,2) and (2,3) share 1; (1,1) and (1,2) share 1; (1,1) and (1,1) share 2.
        If a1 = a3 Then
            If a2 = a4 Then Return 2
        End If
        If a1 = a4 Then
            If a2 = a3 Then Return 2
        End If
        If a1 <> a3 Then
            If a1 <> a4 Then
                If a2 <> a3 Then
                    If a2 <> a4 Then Return 0
                End If
            End If
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Always 2 minus NAllelesSharedBetweenGenotypes for the same alleles.
    ''' </summary>
    Public Function NMismatchesBetweenGenotypes(ByVal a1 As Int32, ByVal a2 As Int32, _
    ByVal a3 As Int32, ByVal a4 As Int32) As Int32

        If a1 = a3 Then
            If a2 = a4 Then Return 0
        End If
        If a1 = a4 Then
            If a2 = a3 Then Return 0
        End If
        If a1 <> a3 Then
            If a1 <> a4 Then
                If a2 <> a3 Then
                    If a2 <> a4 Then Return 2
                End If
            End If
        End If
        Return 1
    End Function

End Module
