Imports System.Math

''' <summary>
''' Alleles are integer codes, with -1 meaning missing.
''' </summary>
Public Module RelatednessCalculations

    Function ParentagePairPossible(ByVal Parent1 As Integer, ByVal Parent2 As Integer, _
                                   ByVal Offspring1 As Integer, ByVal Offspring2 As Integer) _
                               As Boolean

        ' A missing allele (-1) anywhere makes the pair count as possible.
        If Parent1 = -1 Then Return True
        If Parent2 = -1 Then Return True
        If Offspring1 = -1 Then Return True
        If Offspring2 = -1 Then Return True

        'the parent and the offspring must share at least one allele
        If (Parent1 = Offspring1) Then Return True
        If (Parent1 = Offspring2) Then Return True
        If (Parent2 = Offspring1) Then Return True
        If (Parent2 = Offspring2) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Argument order is mother, offspring, father. Returns True when one offspring allele can come
    ''' from each parent, in either order.
    ''' </summary>
    Function ParentageTripletPossible(ByVal mother1 As Integer, ByVal mother2 As Integer, ByVal offspring1 As Integer, _
                                      ByVal offspring2 As Integer, ByVal dad1 As Integer, ByVal dad2 As Integer) _
                                  As Boolean

        ' Only a genotype with both alleles -1 is treated as missing here. A lone -1 goes through
        ' the allele comparisons below.
        If offspring1 = -1 And offspring2 = -1 Then Return True
        ' With one parent missing, the test falls back to the pair rule for the other parent.
        If mother1 = -1 And mother2 = -1 Then Return ParentagePairPossible(dad1, dad2, offspring1, offspring2)
        If dad1 = -1 And dad2 = -1 Then Return ParentagePairPossible(mother1, mother2, offspring1, offspring2)

        'first offspring allele from the mother
        If (offspring1 = mother1) And (offspring2 = dad2) Then Return True
        If (offspring1 = mother1) And (offspring2 = dad1) Then Return True
        If (offspring1 = mother2) And (offspring2 = dad2) Then Return True
        If (offspring1 = mother2) And (offspring2 = dad1) Then Return True
        'or first offspring allele from the father
        If (offspring1 = dad1) And (offspring2 = mother2) Then Return True
        If (offspring1 = dad1) And (offspring2 = mother1) Then Return True
        If (offspring1 = dad2) And (offspring2 = mother2) Then Return True
        If (offspring1 = dad2) And (offspring2 = mother1) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Checks run in a fixed order, so when several alleles match, the first match wins. If nothing
    ''' is shared, no Return is reached and the function gives 0.
    ''' </summary>
    Function AlleleShared(ByVal a1, ByVal a2, ByVal b1, ByVal b2) As Integer
        'Returns an allele shared by the genotypes a and b

        If a1 = b1 Then Return a1
        If a1 = b2 Then Return b2
        If a2 = b1 Then Return a2
        If a2 = b2 Then Return a2
    End Function

    Function LODParentage(ByVal j1 As Integer, ByVal j2 As Integer, _
                                 ByVal p1 As Integer, ByVal p2 As Integer, _
                                 ByVal j1_freq As Double, ByVal j2_freq As Double, ByVal p1_freq As Double, ByVal p2_freq As Double) _
                             As Double
        'Natural log of the odds that (p1, p2) is a parent of juvenile (j1, j2) rather than
        'unrelated to it. A juvenile this parent cannot have gives negative infinity.
        Dim ProbParent, ProbUnrelated As Double

        ' A missing allele gives 0, so this locus adds no information.
        If j1 = -1 Or j2 = -1 Or p1 = -1 Or p2 = -1 Then Return 0

        ProbParent = TransmissionProbability_OneParentUnknown(p1, p2, j1, j2, j1_freq, j2_freq)
        If j1 = j2 Then
            ProbUnrelated = j1_freq ^ 2
        Else
            ProbUnrelated = 2 * j1_freq * j2_freq
        End If
        Return Log(ProbParent / ProbUnrelated)
    End Function

    ''' <summary>
    ''' Each case sets Prob0, Prob1 and Prob2, weighted by delta(0), delta(1) and 1 - delta(0) -
    ''' delta(1). delta(2) is never read.
    ''' </summary>
    Function LikelihoodDeltaOneLocus_NoInbreeding(ByRef delta() As Double, _
                                                  ByVal a1 As Integer, ByVal a2 As Integer, _
                                                  ByVal a3 As Integer, ByVal a4 As Integer, _
                                                  ByVal f1 As Double, ByVal f2 As Double, _
                                                  ByVal f3 As Double, ByVal f4 As Double, _
                                                  Optional ByVal fn As Double = 0) _
                                                  As Double

        'ONE LOCUS

        'Calculates the probability of genotype configuration (a1, a2, a3, a4) given 
        'allele frequencies f1, f2, f3, f4 and genotypic correlations 
        'delta()  = (d1, d2, d3) of the two individuals (a1, a2) and (a3, a4).
        'Note that delta is an array........

        Dim a, b, f, i, Prob0, Prob1, Prob2 As Double
        Dim j As Integer

        ' A missing allele gives a factor of 1, so this locus adds no information.
        If a1 = -1 Then Return 1
        If a2 = -1 Then Return 1
        If a3 = -1 Then Return 1
        If a4 = -1 Then Return 1

        ' The parameters are ByVal, so GenotypeCase reorders only these local copies, together
        ' with their frequencies. The formulas below rely on that standard order.
        j = GenotypeCase(a1, a2, a3, a4, f1, f2, f3, f4)
        Select Case j
            'genotype case one : A1=A2=A3=A4 = 1,1,1,1   (T-matrix element one)
            Case 1
                a = f1
                ' fn = 0 and fn > 0 are the only branches. A negative fn leaves all three
                ' probabilities at 0 in cases 1 to 4.
                If fn = 0 Then
                    Prob0 = a ^ 4
                    Prob1 = a ^ 3
                    Prob2 = a ^ 2
                End If
                If fn > 0 Then
                    Prob0 = a ^ 4
                    '+ P(ICACACACJ, N)
                    Prob0 = Prob0 + 2 * a ^ 3 * fn
                    '+ P(ICACACAJC, N)
                    Prob0 = Prob0 + 2 * a ^ 3 * fn
                    '+ P(ICACACAJJ, N)
                    Prob0 = Prob0 + 4 * a ^ 2 * fn ^ 2


                    '+ P(IIACACAC J, N)
                    Prob1 = a ^ 3
                    '    + P(IIACACA Ji N)
                    Prob1 = Prob1 + a ^ 2 * fn
                    '    + P(IIACAC A J N)
                    Prob1 = Prob1 + a ^ 2 * fn
                    '    + P(IIACA ACJ N)
                    Prob1 = Prob1 + a * fn * (a + fn)

                    '+ P(IIAACACJ, N)
                    Prob2 = a ^ 2
                    '+ P(IIACAACJ, N)
                    Prob2 = Prob2 + 2 * a * fn
                End If

            'genotype case two: A1=A2 <> A3=A4 = 1,1,2,2
            Case 2
                ' After reordering both genotypes are homozygous, so f1 and f3 are the two allele
                ' frequencies.
                a = f1 : b = f3
                If fn = 0 Then
                    Prob0 = a ^ 2 * b ^ 2
                    Prob1 = 0
                    Prob2 = 0
                End If
                If fn > 0 Then
                    Prob0 = a ^ 2 * b ^ 2
                    Prob0 = Prob0 + 2 * a ^ 2 * b * fn
                    Prob0 = Prob0 + 2 * a * b ^ 2 * fn
                    '+ 4 * ab * y^2
                    Prob0 = Prob0 + 4 * a * b * fn ^ 2

                    Prob1 = a * b * fn
                    Prob2 = 0
                End If

            ' Reordering puts the shared allele in a3, so f4 is the frequency of the unshared
            ' allele.
            Case 3
                'genotype case three: A1=A2=A3 <> A4 = 1,1,1,2
                a = f1 : b = f4
                If fn = 0 Then
                    Prob0 = 2 * a ^ 3 * b
                    Prob1 = a ^ 2 * b
                    Prob2 = 0
                End If
                If fn > 0 Then
                    Prob0 = 2 * a ^ 3 * b
                    Prob0 = Prob0 + 4 * a ^ 2 * b * fn
                    Prob1 = a ^ 2 * b
                    Prob1 = Prob1 + a * b * fn
                    Prob2 = 0
                End If

            Case 4
                'genotype case four: A1=A2, A3 <> A4, nothing shared = 1,1,2,3
                a = f1 : b = f3 : f = f4
                If fn = 0 Then
                    Prob0 = 2 * a ^ 2 * b * f
                    Prob1 = 0
                    Prob2 = 0
                End If
                If fn > 0 Then
                    Prob0 = 2 * a ^ 2 * b * f
                    Prob0 = Prob0 + 4 * a * b * f * fn
                    Prob1 = 0
                    Prob2 = 0
                End If
            ' Cases 5 to 7 ignore fn.
            Case 5
                'genotype case five: A1=A3 <> A2=A4 = 1,2,1,2
                a = f1 : b = f2
                Prob0 = 4 * a ^ 2 * b ^ 2
                Prob1 = a * b * (a + b)
                Prob2 = 2 * a * b

            ' The shared allele sits in a1 and a3, so f2 and f4 belong to the two unshared
            ' alleles.
            Case 6
                'genotype case six: A1=A3, A2 <> A4 = 1,2,1,3
                a = f1 : b = f2 : f = f4
                Prob0 = 4 * a ^ 2 * b * f
                Prob1 = a * b * f
                Prob2 = 0
            Case 7
                'genotype case seven: A1 <> A2 <> A3 <> A4 = 1,2,3,4
                a = f1 : b = f2 : f = f3 : i = f4
                Prob0 = 4 * a * b * f * i
                Prob1 = 0
                Prob2 = 0
            Case Else
                Err.Raise(9999)
        End Select

        ' Example, full sibs in case 1 with f1 = 0.1 and fn = 0: 0.25 * 0.0001 + 0.5 * 0.001 +
        ' 0.25 * 0.01 = 0.003025.
        Return delta(0) * Prob0 + delta(1) * Prob1 + (1 - delta(0) - delta(1)) * Prob2

    End Function

    ''' <summary>
    ''' Maps a relationship name to the weights for the 0-, 1- and 2-shared terms. Only the listed
    ''' names are accepted, and any other string raises error 9999.
    ''' </summary>
    Function ProbGenotypesInRelatives(ByVal strRelationship As String, _
                                      ByVal a1 As Integer, _
                                      ByVal a2 As Integer, _
                                      ByVal a3 As Integer, _
                                      ByVal a4 As Integer, _
                                      ByVal f1 As Double, _
                                      ByVal f2 As Double, _
                                      ByVal f3 As Double, _
                                      ByVal f4 As Double, _
                                      Optional ByVal fn As Double = 0) _
                            As Double

        ' delta(2) is set, but the likelihood uses 1 - delta(0) - delta(1) instead, so each set of
        ' three must sum to 1.
        Dim delta(2) As Double


        Select Case strRelationship

            ' Synonymous names carry identical weights, so keep them in step when changing one.
            Case "TWIN"
                delta(0) = 0
                delta(1) = 0
                delta(2) = 1
            Case "SELF"
                delta(0) = 0
                delta(1) = 0
                delta(2) = 1
            Case "PARENTOFFSPRING"
                delta(0) = 0
                delta(1) = 1
                delta(2) = 0
            Case "MOTHEROFFSPRING"
                delta(0) = 0
                delta(1) = 1
                delta(2) = 0
            Case "FATHEROFFSPRING"
                delta(0) = 0
                delta(1) = 1
                delta(2) = 0
            Case "FULLSIBS"
                delta(0) = 0.25
                delta(1) = 0.5
                delta(2) = 0.25
            Case "FULLSIBLINGS"
                delta(0) = 0.25
                delta(1) = 0.5
                delta(2) = 0.25
            Case "HALFSIBS"
                delta(0) = 0.5
                delta(1) = 0.5
                delta(2) = 0
            Case "HALFSIBLINGS"
                delta(0) = 0.5
                delta(1) = 0.5
                delta(2) = 0
            Case "MATERNALHALFSIBS"
                delta(0) = 0.5
                delta(1) = 0.5
                delta(2) = 0
            Case "PATERNALHALFSIBS"
                delta(0) = 0.5
                delta(1) = 0.5
                delta(2) = 0
            Case "UNRELATED"
                delta(0) = 1
                delta(1) = 0
                delta(2) = 0
            Case "FIRSTCOUSIN"
                delta(0) = 0.75
                delta(1) = 0.25
                delta(2) = 0
            Case Else
                Err.Raise(9999)
        End Select

        Return LikelihoodDeltaOneLocus_NoInbreeding(delta, a1, a2, a3, a4, f1, f2, f3, f4, fn)

    End Function

    ''' <summary>
    ''' All arguments are ByRef, so the caller's alleles and frequencies are reordered in place.
    ''' Frequencies are swapped with their alleles so each stays paired, and omitted ones default to
    ''' -1. Example: (3,2,1,1) becomes (1,1,2,3) and returns 4.
    ''' </summary>
    Function GenotypeCase(ByRef a1 As Integer, ByRef a2 As Integer, ByRef a3 As Integer, ByRef a4 As Integer, _
                          Optional ByRef f1 As Double = -1, Optional ByRef f2 As Double = -1, _
                          Optional ByRef f3 As Double = -1, Optional ByRef f4 As Double = -1) _
                      As Integer

        'Determines the genotype case of the tuple of 4 alleles, (a1,a2, a3, a4)
        'and reorders the alleles to the standard form of that case.

        'Track which genotypes are homozygous and which heterozygous
        Dim AB, CD, AC, BD As Boolean

        'Shuffle around so that alleles are in numerical order, makes for easier computing
        If a1 > a2 Then
            SwapIntegers(a1, a2)
            SwapDoubles(f1, f2)
        End If

        If a3 > a4 Then
            SwapIntegers(a3, a4)
            SwapDoubles(f3, f4)
        End If

        'Test all cases to figure out genotypic case
        If a1 = a2 Then AB = True Else CD = True

        ' AB and CD mark the first genotype as homozygous or heterozygous. BD and AC do the same
        ' for the second.
        If a3 = a4 Then BD = True Else AC = True

        'A homozygous genotype always comes first
        If CD And BD Then
            ' Swapping the genotypes means the flags must be swapped too.
            AB = True : CD = False : BD = False : AC = True
            SwapIntegers(a1, a3) : SwapIntegers(a2, a4)
            SwapDoubles(f1, f3) : SwapDoubles(f2, f4)
        End If


        'genotype case one : A1=A2=A3=A4 = 1,1,1,1 
        'genotype case two: A1=A2 <> A3=A4 = 1,1,2,2
        If AB And BD Then
            If a1 = a3 Then Return 1 Else Return 2
        Else
            'genotype case three: A1=A2=A3 <> A4 = 1,1,1,2
            'genotype case four: A1=A2, A3 <> A4, nothing shared = 1,1,2,3
            If AB And AC Then
                If a1 = a3 Then Return 3
                ' Moves the shared allele into a3 so case 3 always reads as 1,1,1,2. This can
                ' leave a3 > a4.
                If a1 = a4 Then SwapIntegers(a3, a4) : SwapDoubles(f3, f4) : Return 3
                If a1 <> a3 And a1 <> a4 Then Return 4
            End If

            'genotype case five: A1=A3 <> A2=A4 = 1,2,1,2
            'genotype case six: A1=A3, A2 <> A4 = 1,2,1,3
            'genotype case seven: A1 <> A2 <> A3 <> A4 = 1,2,3,4
            If CD And AC Then
                If a1 = a3 And a2 = a4 Then Return 5
                If a1 = a4 And a2 = a3 Then SwapIntegers(a3, a4) : SwapDoubles(f3, f4) : Return 5
                If a1 = a3 And a2 <> a4 Then Return 6
                ' These branches swap within genotypes so the shared allele ends up in both a1 and
                ' a3.
                If a1 = a4 And a2 <> a3 Then SwapIntegers(a3, a4) : SwapDoubles(f3, f4) : Return 6
                If a2 = a4 And a1 <> a3 Then SwapIntegers(a1, a2) : SwapIntegers(a3, a4) : SwapDoubles(f1, f2) : SwapDoubles(f3, f4) : Return 6
                If a2 = a3 And a1 <> a4 Then SwapIntegers(a1, a2) : SwapDoubles(f1, f2) : Return 6
                If a1 <> a3 And a1 <> a4 And a2 <> a3 And a2 <> a4 Then Return 7
            End If

            Err.Raise(9999)
        End If

    End Function

    ''' <summary>
    ''' Uses its own numbering, 1 to 9, which does not match GenotypeCase. Nothing is reordered,
    ''' despite ByRef.
    ''' </summary>
    Function GenotypeCaseOrdered(ByRef a1 As Integer, ByRef a2 As Integer, _
                                 ByRef b1 As Integer, ByRef b2 As Integer) _
                                 As Integer

        'Determines the genotype case of the tuple of 2 genotypes,
        '(a1,a2), (b1,b2) 

        Dim [shared], distinct As Integer

        [shared] = NAllelesShared(a1, a2, b1, b2)

        ' distinct counts how many of the two genotypes are heterozygous.
        If a1 <> a2 Then distinct += 1
        If b1 <> b2 Then distinct += 1

        If distinct = 0 Then
            'A1=A2, B1=B2
            If a1 = b1 Then Return 1 Else Return 2 'A1=A2=B1=B2
        ElseIf distinct = 1 Then
            If [shared] = 1 Then
                If a1 = a2 Then Return 3 ' A1=A2=B1<>B2
                If b1 = b2 Then Return 4 'A1<>A2=B1=B2
                Err.Raise(9999)
            End If
            If [shared] = 0 Then
                If a1 = a2 Then Return 5 'A1=A2<>B1<>B2
                If b1 = b2 Then Return 6 'A1<>A2<>B1=B2
            End If
            Err.Raise(9999)
        ElseIf distinct = 2 Then
            If [shared] = 2 Then Return 7 'A1<>A2, B1<>B2, two alleles shared
            If [shared] = 1 Then Return 8 'A1<>A2, B1<>B2, one allele shared
            If [shared] = 0 Then Return 9 'A1<>A2, B1<>B2, nothing shared
        End If

        Err.Raise(9999)
    End Function

    ''' <summary>
    ''' Parents are (d1, d2) and (s1, s2). The offspring genotype is used only for the feasibility
    ''' check and, in case 5, to tell homozygous from heterozygous. Otherwise the result depends on
    ''' the parents' case alone.
    ''' </summary>
    Function TransmissionProbability(ByVal d1 As Integer, _
                                     ByVal d2 As Integer, _
                                     ByVal s1 As Integer, _
                                     ByVal s2 As Integer, _
                                     ByVal j1 As Integer, _
                                     ByVal j2 As Integer) _
                            As Double


        'Calculates the probability of joint genotype (j1, j2) in the 
        'offspring given that the two parents have genotypes (d1, d2)
        '(s1, s2) respectively.
        'Straigthforward Mendellian segregation.

        Dim TProb As Double
        Dim Dump1, Dump2, Dump3, Dump4 As Double
        ' GenotypeCase needs variables for its ByRef frequencies. These only absorb the swaps.
        Dump1 = -1
        Dump2 = -1
        Dump3 = -1
        Dump4 = -1

        ' Argument order is mother, offspring, father, so d takes the mother's place and s the
        ' father's. This runs before GenotypeCase reorders d and s.
        If Not ParentageTripletPossible(d1, d2, j1, j2, s1, s2) Then
            TProb = 0
            Return TProb
        End If


        Select Case GenotypeCase(d1, d2, s1, s2, Dump1, Dump2, Dump3, Dump4)
            'genotype case one
            Case 1 : TProb = 1
            Case 2 : TProb = 1
            Case 3 : TProb = 0.5
            Case 4 : TProb = 0.5
            ' Two heterozygous parents with the same alleles: 1/2 x 1/2 gives 1/1 with 0.25 and
            ' 1/2 with 0.5.
            Case 5 : If j1 = j2 Then TProb = 0.25 Else TProb = 0.5
            Case 6 : TProb = 0.25
            Case 7 : TProb = 0.25
        End Select

        Return TProb
    End Function

    ''' <summary>
    ''' f1 and f2 are read as the frequencies of the offspring alleles o1 and o2. The unknown parent
    ''' supplies whichever allele the known parent did not.
    ''' </summary>
    Function TransmissionProbability_OneParentUnknown(ByVal p1 As Integer, _
                                                      ByVal p2 As Integer, _
                                                      ByVal o1 As Integer, _
                                                      ByVal o2 As Integer, _
                                                      ByVal f1 As Double, _
                                                      ByVal f2 As Double) _
                                                  As Double

        'p1, p2 are the alleles of the known parent
        'o1, o2 are the alleles of the offspring

        Debug.Assert(f1 >= 0 And f1 <= 1)
        ' Debug.Assert checks run only in debug builds, and a -1 missing allele fails them.
        Debug.Assert(f2 >= 0 And f2 <= 1)

        Debug.Assert(p1 >= 0)
        Debug.Assert(p2 >= 0)
        Debug.Assert(o1 >= 0)
        Debug.Assert(o2 >= 0)

        Dim [shared] As Integer

        [shared] = NAllelesShared(p1, p2, o1, o2)

        'case 0

        If [shared] = 0 Then
            Return 0
        Else
            'Equation 1
            If p1 = p2 Then 'Step 1, m1 = m2
                If o1 = o2 Then 'step 2

                    'Both the parent and the offspring are homozygous
                    'for the same allele

                    If f1 <> f2 Then Err.Raise(9999)

                    Return f1 'P(M1,M2|m1,f1,m2,f2) = f1
                End If
            End If

            If p1 = p2 Then 'Step 3, m1 = m2
                If o1 <> o2 Then 'Step 4

                    If o1 = p1 Then Return f2 'j #1
                    If o2 = p1 Then Return f1 'j #2
                End If
            End If

            'Equation 3
            If p1 <> p2 Then 'Step 1
                If o1 = o2 Then 'Step 2
                    ' The known parent passes the shared allele with probability 1/2, and the
                    ' unknown parent must supply the same one.
                    Return 0.5 * f1
                End If
            End If

            'Equation 4
            If p1 <> p2 Then 'Step 1
                If o1 <> o2 Then 'step 5 
                    ' Both offspring alleles match the parent, so either could come from the
                    ' unknown parent. Example: parent 1/2, offspring 1/2, f1 = 0.2, f2 = 0.3 gives
                    ' 0.5 * 0.5 = 0.25.
                    If [shared] = 2 Then Return 0.5 * (f1 + f2) 'j case #7

                    If o1 = p1 Then Return 0.5 * f2  'j case #1 / #3

                    If o1 = p2 Then Return 0.5 * f2  'j case #2 / #4
                    If o2 = p1 Then Return 0.5 * f1  'j case #5 / #8
                    If o2 = p2 Then Return 0.5 * f1  'j case #6 / #9


                End If
            End If

            Err.Raise(9999)
        End If

    End Function

    ''' <summary>
    ''' The parameters are ByVal, so the caller's alleles are not reordered.
    ''' </summary>
    Function AlleleSharingIndex(ByVal a1 As Integer, ByVal a2 As Integer, _
                  ByVal a3 As Integer, ByVal a4 As Integer) As Double

        'Determines the genotypic case of the quadruple (a,b,c,d) and returns the allele
        'sharing statistic of that case.

        Dim gt As Integer

        gt = GenotypeCase(a1, a2, a3, a4)

        Select Case gt
            Case 1 : Return 1
            Case 2 : Return 0

            Case 3 : Return 0.5
            Case 4 : Return 0

            Case 5 : Return 0.5
            Case 6 : Return 0.25
            Case 7 : Return 0


            Case Else : Err.Raise(9999)
        End Select
    End Function

    ''' <summary>
    ''' No return type is declared, so the result comes back as Object. Example: (1,2) and (2,1)
    ''' give same = 0 and different = 2, so 2. (1,1) and (1,2) give 1 either way.
    ''' </summary>
    Function NAllelesShared(ByVal a1 As Integer, ByVal a2 As Integer, ByVal b1 As Integer, ByVal b2 As Integer)

        'Determines the number of alleles shared between (a1, a2) and (b1, b2).
        'Matches in the same position and in crossed positions are counted apart,
        'the larger count is returned.

        Dim same, different As Integer


        If a1 = b1 Then same += 1
        If a2 = b2 Then same += 1

        If a1 = b2 Then different += 1
        If a2 = b1 Then different += 1


        If same > different Then
            Return same
        Else
            Return different
        End If

    End Function

    ''' <summary>
    ''' Scores differ from AlleleSharingIndex in cases 3, 5 and 6. For example, 1,2,1,2 gives 1 here
    ''' and 0.5 there.
    ''' </summary>
    Function SimilarityIndex(ByVal a1 As Integer, ByVal a2 As Integer, _
                             ByVal a3 As Integer, ByVal a4 As Integer) As Double


        'Determines the case of Quadruple (a1, a2, a3, a4)
        'Case result returned

        Select Case GenotypeCase(a1, a2, a3, a4)
            Case 1 : Return 1
            Case 2 : Return 0
            Case 3 : Return 0.75
            Case 4 : Return 0
            Case 5 : Return 1
            Case 6 : Return 0.5
            Case 7 : Return 0
        End Select
    End Function

End Module
