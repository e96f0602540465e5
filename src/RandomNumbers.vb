''' <summary>
''' All functions here draw from objRandom, one shared System.Random. System.Random is not
''' thread-safe, so calls from several threads need outside locking.
''' </summary>
Public Module RandomNumbers

    ''' <summary>
    ''' module-level random number generator
    ''' </summary>
    Public objRandom As New Random(DateTime.Now.Ticks Mod Int32.MaxValue)

    ''' <summary>
    ''' This function creates a random integer between [min, max]
    ''' </summary>
    ''' <param name="min">minimum value of integer randomly chosen</param>
    ''' <param name="max">maximum value of integer randomly chosen</param>
    ''' <remarks>This uses objRandom, the modular random number generator.</remarks>
    Public Function RandomInteger(ByVal min As Int32, ByVal max As Int32) As Int32
        ' Random.Next excludes its upper bound, hence max + 1. A max of Int32.MaxValue overflows
        ' here.
        Return objRandom.Next(min, max + 1)
    End Function

    ''' <summary>
    ''' This function creates a random double between [0,1)
    ''' </summary>
    Public Function RandomDouble() As Double
        Return objRandom.NextDouble()
    End Function

    ''' <summary>
    ''' This function creates a random double between (0,1)
    ''' </summary>
    Public Function RandomDouble_NonZero() As Double
        Dim i As Double
        Do
            ' Zero is redrawn so callers can take the logarithm of the result.
            i = objRandom.NextDouble()
        Loop Until i > 0
        Return i
    End Function


    '------Function that returns a new random number which will differ from the
    '   input.
    Public Function NewRandomInteger(ByVal min As Int32, ByVal max As Int32, _
                        ByVal current As Int32) As Int32
        Dim a As Int32
        While True
            ' Loops until a different value comes up, so the range must hold at least one value
            ' other than current.
            a = RandomInteger(min, max)
            If a <> current Then
                Return a
            End If
        End While
    End Function

    '------Function that returns an array of n distinct random integers between
    '   min and max.
    Public Function RandomIntegers(ByVal n As Int32, ByVal min As Int32, _
                                   ByVal max As Int32) As Int32()
        Dim i, j As Int32
        Dim ary(n - 1) As Int32
        Dim allnums((max - min)) As Int32
        ' n may not exceed the max - min + 1 values available. The whole range is shuffled, so
        ' memory grows with max - min, not with n.
        If n > ((max - min + 1)) Then Err.Raise(9999, , "RandomIntegers")
        For i = min To max
            allnums(i - min) = i
        Next i
        RandomizeArray(allnums)
        For j = 0 To n - 1
            ary(j) = allnums(j)
        Next j
        Return ary
    End Function

    '------Provided an array of integers, randomizes the variables
    Public Sub RandomizeArray(ByRef integers() As Int32)
        Dim i, j As Int32
        Dim c As Int32 = UBound(integers)
        ' Shuffles in place, each position swapping with one at or after it, so every order is
        ' equally likely. An empty array gives c = -1 and no swaps.
        For i = 0 To c
            j = RandomInteger(i, c)
            SwapIntegers(integers(i), integers(j))
        Next i
    End Sub

    '------Provided an array of doubles, randomizes the variables
    Public Sub RandomizeArray(ByRef doubles() As Double)
        Dim i, j As Int32
        Dim c As Int32 = UBound(doubles)
        For i = 0 To c
            j = RandomInteger(i, c)
            SwapDoubles(doubles(i), doubles(j))
        Next i
    End Sub


    ''' <summary>
    ''' This function returns an array of n values that are random and sum to 1,
    ''' supposedly uniformly distributed across an n-1 simplex.
    '''   x_i > 0, sum_i x_i = 1
    ''' </summary>
    ''' <param name="n">Number of elements that should be in the array.</param>
    ''' <returns>Array A() of n elements that range in the open interval (0,1).
    ''' The elements of A sum to 1.</returns>
    ''' <remarks>It selects n-1 random values uniformly from [0,1), sorts them and
    ''' returns the gaps between them.</remarks>
    Public Function BrokenStickNumbers(ByVal n As Int32) As Double()
        If n < 1 Then Err.Raise(9999)
        Dim BSNs(n - 1) As Double

        If n = 1 Then
            BSNs(0) = 1
        Else
            Dim RSum As Double
            Dim RNs(0 To n - 2) As Double
            For j As Int32 = 0 To n - 2
                RNs(j) = RandomDouble()
            Next j
            Array.Sort(RNs)
            ' The parts are the gaps between sorted cut points. With n = 3 and draws 0.7 and 0.2,
            ' sorted {0.2, 0.7} gives {0.2, 0.5, 0.3}.
            BSNs(0) = RNs(0)
            For j As Int32 = 1 To n - 2
                BSNs(j) = (RNs(j) - (RNs(j - 1)))
            Next j
            BSNs(n - 1) = 1.0 - RNs(n - 2)
            For j As Int32 = 0 To n - 1
                RSum = RSum + BSNs(j)
            Next j
            ' Rounding guard: the parts must sum to 1 within 1e-5.
            If Math.Abs(RSum - 1.0) > 0.00001 Then Err.Raise(9999)
        End If
        Return BSNs
    End Function

    ''' <summary>
    ''' Function returns a doublet of random x1 and x2 chosen from the given normal
    ''' distribution characteristics.
    ''' </summary>
    ''' <param name="x1">Random first variable.</param>
    ''' <param name="x2">Random second variable.</param>
    ''' <param name="u1">Mean of U1.</param>
    ''' <param name="u2">Mean of U2.</param>
    ''' <param name="s1">Standard deviation of U1.</param>
    ''' <param name="s2">Standard deviation of U2.</param>
    ''' <param name="rho">Correlation between U1 and U2.</param>
    ''' <remarks>x1 and x2 are passed by reference.</remarks>
    Public Sub RandomNumbersBivariateNormal(ByRef x1 As Double, ByRef x2 As Double, _
                            ByVal u1 As Double, ByVal u2 As Double, _
                            ByVal s1 As Double, ByVal s2 As Double, _
                            ByVal rho As Double)
        Dim z1, z2 As Double

        z1 = RandomNumberNormal()
        z2 = RandomNumberNormal()

        x1 = z1 * s1 + u1
        ' x2 reuses z1, which gives correlation rho. With rho = 0.6 the standard part is 0.6 z1 +
        ' 0.8 z2. A rho above 1 in size makes the square root NaN.
        x2 = rho * z1 + z2 * Math.Sqrt(1.0 - rho ^ 2)
        x2 = x2 * s2 + u2
    End Sub


    ''' <summary>
    ''' This function returns a random number selected from a beta distribution
    ''' with parameters p and q.
    ''' </summary>
    ''' <param name="p">Parameter p of the beta distribution, shape 1</param>
    ''' <param name="q">Parameter q of the beta distribution, shape 2</param>
    Public Function RandomNumbersBeta(ByVal p As Double, ByVal q As Double) As Double
        Dim Alpha, Delta, Gamma, u1, u2, v, w, y As Double
        ' A zero shape returns 0 without sampling.
        If p = 0 Then Return 0
        If q = 0 Then Return 0
        Alpha = p + q
        If Minimum(p, q) <= 1 Then
            Delta = Maximum(1 / p, 1 / q)
        Else
            Delta = System.Math.Sqrt((Alpha - 2) / (2 * p * q - Alpha))
        End If
        Gamma = p + 1 / Delta
        ' Draws are repeated until the acceptance test holds, so the number of passes is random.
        Do
            u1 = RandomDouble()
            u2 = RandomDouble()
            v = Delta * System.Math.Log(u1 / (1 - u1))
            w = p * (Math.E ^ v)
        Loop Until Alpha * System.Math.Log(Alpha / (q + w)) + Gamma * v - 1.3862944 >= Math.Log(u1 ^ 2 * u2)
        y = w / (q + w)
        Return y
    End Function


    Public Function DirichletUniform(ByVal k As Int32) As Double()
        Dim zu As Double
        Dim es(k), fs(k - 1) As Double
        For i As Int32 = 0 To k - 1
            ' Normalised unit exponentials are uniform on the simplex. The last share is 1 minus
            ' the others, so the first k entries sum to 1 up to rounding.
            es(i) = -Math.Log(RandomDouble())
            zu += es(i)
        Next i
        For i As Int32 = 0 To k - 2
            fs(i) = es(i) / zu
        Next i
        fs(k - 1) = 1
        For i As Int32 = 0 To k - 2
            fs(k - 1) -= fs(i)
        Next i
        Return fs
    End Function


    ''' <summary>
    ''' This function returns a random number chosen from the gamma distribution.
    ''' </summary>
    ''' <param name="a">Double that is the parameter in the order of the gamma function
    ''' to be iterated through.</param>
    ''' <returns>A random number from a gamma distribution.</returns>
    ''' <remarks>This function is based on the pseudo-code from Press, et. al.,
    ''' Numerical Recipes in C.</remarks>
    Public Function RandomNumbersGamma(ByVal a As Double) As Double
        Dim Cond1, Cond2 As Boolean
        Dim x, u, v, w, y, z As Double
        Dim Int_Alpha As Int32
        '-------------alpha < 1
        If a < 1 Then
            ' For a shape below 1, draw until w + y <= 1, then scale an exponential deviate by w /
            ' (w + y).
            Do
                u = RandomDouble()
                v = RandomDouble()
                w = u ^ (1 / a)
                y = v ^ (1 / (1 - a))
            Loop Until w + y <= 1
            z = -Math.Log(RandomDouble())
            Return (z * w) / (w + y)

            '-------------otherwise if alpha == 1, return the standard exponential
        ElseIf a = 1 Then
            Return -Math.Log(RandomDouble())

        Else
            '---------------if the value is an integer, solve it this way
            If a = Int((a)) And a < 6 Then
                w = 1
                Int_Alpha = CInt(a)
                For i As Int32 = 1 To Int_Alpha
                    w = w * RandomDouble()
                Next i
                w = -Math.Log(w)
                Return w
            Else

                '---------------otherwise, solve it using the rejection method
                Dim Alpha_m1, Alpha_3a4_3div5 As Double
                Alpha_m1 = (a - 1)
                Alpha_3a4_3div5 = (3 * a - 0.75)
                Do
                    u = RandomDouble()
                    v = RandomDouble()
                    y = u * (1 - u)
                    z = Math.Sqrt((Alpha_3a4_3div5) / y) * (u - 0.5)

                    w = Alpha_m1 + z
                    ' A negative w is rejected. Cond1 and Cond2 are still False here, since any
                    ' earlier pass that set either one to True ended the loop.
                    If w >= 0 Then
                        x = (64 * y ^ 3) * v ^ 2
                        Cond1 = x <= 1 - 2 * z ^ 2 / w
                        ' The logarithm in Cond2 is needed only when the cheaper Cond1 test fails.
                        If Not Cond1 Then
                            Cond2 = Math.Log(x) <= 2 * (Alpha_m1 * Math.Log(w / Alpha_m1) - z)
                        End If
                    End If
                Loop While Cond1 = False And Cond2 = False

                Return w
            End If
        End If
    End Function


    ''' <summary>
    ''' This function returns an array of doubles which represent random
    ''' numbers that would be returned by RandomNumbersGamma, when run on
    ''' each element of the array.  The returned array is then scaled so that
    ''' the elements of the array sum to 1, allowing them to be used in a Dirichlet
    ''' distribution.
    ''' </summary>
    ''' <param name="a">Array of parameters such that each element represents the
    ''' Gamma function's parameter and so that the array represents the parameters for the
    ''' Dirichlet distribution.</param>
    ''' <returns>Array of doubles which are all 0.0<=a<=1.0, and are selected
    ''' according to input parameters.  The returned array sums to 1, and can
    ''' be used in a Dirichlet distribution.</returns>
    ''' <remarks>This array is simply scaled so that all values sum to 
    ''' one.  This is the method followed from Numerical Recipes</remarks>
    Public Function RandomNumbersDirichlet(ByVal a() As Double) As Double()
        Dim Sum As Double
        Dim k As Int32 = a.Length
        '-------------create an array of length A that fills the
        ' dirichlet function with random values selected from the gamma
        ' distribution.
        Dim Gam(k - 1), fs(k - 1) As Double
        ' A single category always gets the whole share, with no gamma draw.
        If k = 1 Then
            fs(0) = 1
            Return fs
        Else
            For i As Int32 = 0 To k - 1
                Gam(i) = RandomNumbersGamma(a(i))
                Sum += Gam(i)
            Next i
            For i As Int32 = 0 To k - 1
                ' Each gamma draw is divided by their total, so the shares sum to 1.
                fs(i) = Gam(i) / Sum
            Next i
            Return fs
        End If

    End Function

    ''' <summary>
    ''' This function returns an array of counts corresponding to the
    ''' categories, such that the sum of those counts is equal to n.
    ''' Such is the equivalent of rolling a dice n times.
    ''' </summary>
    ''' <param name="f">The array of frequencies between 0 and 1, f(i) gives the
    ''' probability of event i.</param>
    ''' <param name="n">The integer number of times the dice is rolled.</param>
    ''' <returns>Array of integers whose sum is equal to the integer n, each element
    ''' is equal to the count of events from the roll whose probability equaled the
    ''' frequency in the corresponding element of the input array.</returns>
    ''' <remarks>Uses the function RandomNumberDistribution.</remarks>
    Public Function RandomNumbersMultinomialCounts(ByRef f() As Double, ByVal n As Int32) As Int32()
        Dim n_elements As Int32 = f.Length
        Dim returnList(n_elements - 1) As Int32
        ' Counts sum to n. f is read, not changed.
        For j As Int32 = 1 To n
            Dim i As Int32 = RandomNumberDistribution(f)
            returnList(i) += 1
        Next j
        Return returnList
    End Function


    ''' <summary>
    ''' This function simulates a random poisson event to return whether the event is a zero
    ''' event.  In other words, given a u = mean of poisson distribution, return whether or
    ''' not a 0 Poisson occured.
    ''' </summary>
    ''' <returns>Boolean of whether or not the function resulted in a poisson 0.</returns>
    Public Function PoissonZero(ByVal u As Double) As Boolean
        ' The cap keeps Math.E ^ u finite for the division; exp(700) is near 1e304,
        ' below the Double maximum. The mean must still be positive.
        If u > 700 Then u = 700
        If u <= 0 Then Err.Raise(9999, , "Program is trying to determine whether a Poisson Event with a mean of " & u & "occurred.")
        Dim er As Double = RandomDouble()
        ' The chance of a zero count for a Poisson with mean u is exp(-u).
        If er < 1.0 / Math.E ^ u Then Return True
        Return False
    End Function

    '''<summary>
    ''' This function returns a random integer value distributed according to the
    ''' Poisson distribution.
    ''' </summary>
    ''' <param name="u">The mean of the Poisson distribution.</param>
    ''' <returns>An integer distributed according to Poisson distribution with
    ''' mean = u.</returns>
    Public Function RandomNumberPoisson(ByVal u As Double) As Int32
        Dim p As Double
        Dim x As Int32
        Dim g As Double = Math.Exp(-u)
        p = 1
        ' Multiplies uniforms until the product falls below exp(-u). The number of factors minus
        ' one is Poisson with mean u, taking about u + 1 passes.
        Do
            x += 1
            p = p * (RandomDouble())
        Loop While p >= g
        Return x - 1
    End Function

    ''' <summary>
    ''' Function returns 0 or 1 with equal probability.
    ''' </summary>
    ''' <remarks>Basically, a coin flip.  Uses RandomDouble.</remarks>
    Public Function Random01() As Int32
        If RandomDouble() < 0.5 Then Return 0
        Return 1
    End Function

    ''' <summary>
    ''' This function selects a random number (from 0 to n - 1) according to a vector of
    ''' Length n containing the probabilities of every event.
    ''' </summary>
    ''' <param name="f">The table of probabilities of every event.</param>
    ''' <returns>An integer equal to the event selected.</returns>
    Public Function RandomNumberDistribution(ByVal f() As Double) As Int32
        Dim j As Int32
        Dim n As Int32 = f.Length
        Dim a As Double = RandomDouble()
        Dim s As Double
        ' Returns the first index whose running sum exceeds a. With f = {0.2, 0.5, 0.3} and a =
        ' 0.65 that is index 1. Zero entries are never chosen. If f sums to no more than a, error
        ' 9999 is raised.
        For i As Int32 = 0 To n - 1
            s += f(i)
            If s > a Then
                j = i
                Return j
            End If
        Next i
        Err.Raise(9999)
        Return j
    End Function

    '------Overload; function selects a random number according to a vector of
    'Length n containing the multinomial counts (or actually an integer multiple
    'of probabilities.)  This is needed in the event that the data match numbers
    'that cannot necessarily be made into integer multiples of a true set of probabilities.
    Public Function RandomNumberDistribution(ByVal f() As Int32) As Int32
        Dim j As Int32
        Dim n As Int32 = ArrayProcedures.Arrays_Sum(f)
        Dim m As Int32 = f.Length
        ' t takes n values, 1 to n inclusive, and the first index whose running count reaches
        ' t is returned. With f = {2, 3}, t from 1 to 2 gives 0 and t from 3 to 5 gives 1.
        Dim t As Double = RandomInteger(1, n)
        Dim s As Double
        For i As Int32 = 0 To m - 1
            s += f(i)
            If s >= t Then
                j = i
                Return j
            End If
        Next i
        Err.Raise(9999)
        Return j
    End Function

    '------Special subroutine that, given a table of values, will select
    'a random value from it.
    Public Sub SelectRandomNumberFromTable(ByRef i As Int32, ByRef j As Int32, _
                                           ByVal f(,) As Double)
        Dim c1 As Int32 = UBound(f, 1)
        Dim c2 As Int32 = UBound(f, 2)
        Dim r As Double = RandomDouble()
        Dim s As Double
        ' Cells are scanned row by row, and i and j are left at the chosen cell. The table must
        ' sum to more than r, or error 9999 is raised.
        For i = 0 To c1
            For j = 0 To c2
                s += f(i, j)
                If s > r Then
                    Exit Sub
                End If
            Next j
        Next i
        Err.Raise(9999)
    End Sub

    ''' <summary>
    ''' This function uses a logistic normal regression function to generate
    ''' a random probability from a normal deviate, according to convenient parameters.
    ''' </summary>
    ''' <param name="Intercept">Parameter initializing the "middle" probability.</param>
    ''' <param name="Slope">Slope on the response variable.</param>
    ''' <param name="StDev">Standard Deviation parameter, sigma for the normal distribution.</param>
    ''' <param name="x">Deviate on the response variable; 0 results in only a transformed
    ''' normal distribution.</param>
    ''' <returns>The probability p.</returns>
    Public Function RandomNumberLogisticNormal(ByVal Intercept As Double, ByVal Slope As Double, _
            ByVal StDev As Double, ByVal x As Double) As Double
        Dim e As Double = RandomNumberNormal(0, StDev)
        ' Noise is added on the logit scale, logit(Intercept) + Slope * x + e, then mapped back to
        ' (0,1). Intercept must lie strictly between 0 and 1. With Intercept 0.5, x = 0 and e = 0,
        ' p is 0.5.
        Dim t As Double = System.Math.Exp(System.Math.Log(Intercept / (1 - Intercept)) + Slope * x + e)
        Dim p As Double = t / (1 + t)
        Return p
    End Function


    ''' <summary>
    ''' This function picks a random number that is distributed according to the
    ''' normal distribution.
    ''' </summary>
    ''' <param name="mean">Default = 0; The mean of the distribution in the domain of x</param>
    ''' <param name="StDev">Default = 1; The standard deviation of the distribution in the
    ''' domain of x</param>
    ''' <returns>Value distributed according to the normal distribution</returns>
    ''' <remarks>Algorithm polar method as identified in Press, Numerical Recipes.</remarks>
    Public Function RandomNumberNormal(Optional ByVal mean As Double = 0, _
                                Optional ByVal StDev As Double = 1) As Double
        Dim v1, v2, r As Double
        Dim x As Double
        Do
            v1 = 2 * RandomDouble() - 1
            v2 = 2 * RandomDouble() - 1
            r = v1 ^ 2 + v2 ^ 2
        Loop Until r <= 1
        ' Only the v1 deviate is returned. v2 enters only through r.
        x = v1 * Math.Sqrt(-2.0 * Math.Log(r) / r)
        Return x * StDev + mean
    End Function

    ''' <summary>
    ''' This function generates a random list of integers without duplicates.
    ''' It will create a random list of the integers 0 <= x < n.
    ''' </summary>
    Public Function RandomizedIntegers(ByVal n As Int32) As Int32()
        Dim ary(n - 1) As Int32
        For i As Int32 = 0 To n - 1
            ary(i) = i
        Next
        ' Returns 0 To n - 1 in shuffled order. n = 0 gives an empty array.
        RandomizeArray(ary)
        Return ary
    End Function

End Module
