Imports System.IO
Imports prisanix
Imports Xunit

''' <summary>
''' Tests of the shared helper module: random-number distributions, shuffles, sorts, combinations,
''' matrix algebra, and string, array and file utilities.
''' </summary>
Public Class HelperModuleTests

    <Fact>
    Public Sub RandomNumbersFollowTheirDistributions()
        ' 20000 draws keep each sample mean within a few standard errors of its expected value.
        Const n As Integer = 20000
        Dim beta, gamma, normal, poisson As Double
        Dim picks(1) As Integer
        For i = 1 To n
            beta += RandomNumbersBeta(2, 3)
            gamma += RandomNumbersGamma(3)
            normal += RandomNumberNormal(5, 2)
            poisson += RandomNumberPoisson(2.5)
            picks(RandomNumberDistribution(New Integer() {2, 3})) += 1
            ' A weight of 0 is never picked, so index 1 comes back every time.
            Assert.Equal(1, RandomNumberDistribution(New Integer() {0, 5}))
        Next
        ' The expected means are Beta(2, 3) = 2/5 = 0.4, Gamma(3) = 3, normal 5 and Poisson 2.5.
        ' Weights {2, 3} pick index 0 with probability 2/5.
        Assert.InRange(beta / n, 0.39, 0.41)
        Assert.InRange(gamma / n, 2.9, 3.1)
        Assert.InRange(normal / n, 4.92, 5.08)
        Assert.InRange(poisson / n, 2.43, 2.57)
        Assert.InRange(picks(0) / n, 0.38, 0.42)

        ' Dirichlet and broken-stick vectors sum to 1, and multinomial counts sum to the number of
        ' trials, 50.
        Dim d = DirichletUniform(4)
        Assert.Equal(4, d.Length)
        Assert.Equal(1.0, d.Sum(), 9)
        Assert.Equal(1.0, RandomNumbersDirichlet(New Double() {1, 2, 3}).Sum(), 9)
        Assert.Equal(1.0, BrokenStickNumbers(5).Sum(), 9)
        Assert.Equal(50, RandomNumbersMultinomialCounts(New Double() {0.2, 0.8}, 50).Sum())
        ' Five distinct integers drawn from 3 to 7 must be every value in that range.
        Assert.Equal(Enumerable.Range(3, 5), RandomIntegers(5, 3, 7).OrderBy(Function(x) x))
        Assert.Equal(Enumerable.Range(0, 6), RandomizedIntegers(6).OrderBy(Function(x) x))
        Assert.NotEqual(4, NewRandomInteger(4, 5, 4))
        Assert.InRange(RandomInteger(2, 3), 2, 3)
        Assert.InRange(Random01(), 0, 1)
        Assert.True(RandomDouble_NonZero() > 0)
        Dim x1, x2 As Double
        RandomNumbersBivariateNormal(x1, x2, 0, 0, 1, 1, 1)
        ' A correlation of 1 makes the two normal draws equal.
        Assert.Equal(x1, x2, 9)
        Assert.Equal(0.5, RandomNumberLogisticNormal(0.5, 1, 0, 0), 9)
        Dim r, c As Integer
        ' Only cell (1, 0) has nonzero weight, so it is always the one selected.
        SelectRandomNumberFromTable(r, c, New Double(,) {{0, 0}, {1, 0}})
        Assert.Equal({1, 0}, {r, c})
        Dim arr = {1, 2, 3, 4}
        RandomizeArray(arr)
        Assert.Equal(10, arr.Sum())
    End Sub

    <Fact>
    Public Sub ShufflesMakeEveryOrderEquallyLikely()
        ' Six orders each expected at 1/6 ≈ 0.167 of 60000 shuffles, with 0.01 of slack on either
        ' side.
        Const n As Integer = 60000
        Dim orders As New Dictionary(Of String, Integer)
        For i = 1 To n
            Dim a = {0, 1, 2}
            RandomizeArray(a)
            Dim key = String.Join("", a)
            orders(key) = If(orders.ContainsKey(key), orders(key), 0) + 1
        Next
        Assert.Equal(6, orders.Count)
        For Each c In orders.Values
            Assert.InRange(c / n, 0.157, 0.177)
        Next
    End Sub

    <Fact>
    Public Sub SortingAndCombinations()
        Dim items = {10, 20, 30}
        Dim keys = {3, 1, 2}
        ' Items are reordered by ascending key: keys 1, 2, 3 give 20, 30, 10.
        ParallelBubbleSort(items, keys)
        Assert.Equal(New Integer() {20, 30, 10}, items)
        ' With False the indices come in ascending order of value: 0.1, 0.5, 0.9 gives 1, 0, 2.
        ' With True they come in descending order: 9, 5, 1 gives 2, 0, 1.
        Assert.Equal(New Integer() {1, 0, 2}, HeapSortIndex(New Double() {0.5, 0.1, 0.9}, False))
        Assert.Equal(New Integer() {2, 0, 1}, HeapSortIndex(New Integer() {5, 1, 9}, True))
        Assert.Equal(9.0, Max3(1, 9, 3))
        ' Max3 returns the maximum wherever the tie falls.
        Assert.Equal({5.0, 5.0, 5.0}, {Max3(5, 5, 3), Max3(5, 3, 5), Max3(3, 5, 5)})
        Dim a = 1, b = 2
        SwapIntegers(a, b)
        Assert.Equal({2, 1}, {a, b})

        ' Starting from {-1, -1}, the pairs of 4 come in lexicographic order. Once the last pair
        ' is passed, comb(0) returns to -1.
        Dim comb = {-1, -1}
        Dim seen As New List(Of String)
        Do
            NextCombination(comb, 4, 2)
            If comb(0) = -1 Then Exit Do
            seen.Add(comb(0) & comb(1))
        Loop
        Assert.Equal({"01", "02", "03", "12", "13", "23"}, seen)

        ' A 0/1 mask of length 4 with two ones steps through all six choices. It then gives all
        ' zeros and starts again at 1100.
        Dim mask(3) As Integer
        Dim masks As New List(Of String)
        For i = 1 To 7
            NextCombination_List(mask, 2)
            masks.Add(String.Join("", mask))
        Next
        Assert.Equal({"1100", "1010", "1001", "0110", "0101", "0011", "0000"}, masks)
        NextCombination_List(mask, 2)
        Assert.Equal(New Integer() {1, 1, 0, 0}, mask)
    End Sub

    <Fact>
    Public Sub MatrixInversesProductsAndTranspose()
        Dim m = New Double(,) {{4, 7}, {2, 6}}
        ' In the 4 x 4 matrix the third pivot is 0 but for rounding, so it needs partial pivoting.
        For Each a In {m, New Double(,) {{3, -4, 3, 4}, {4, -4, 0, -2}, {1, -2, 3, -1}, {-3, 0, 4, -1}}}
            For Each inv In {MatrixInverse_GaussJordan(a), MatrixInverse_GaussElimination(a)}
                ' The product of each matrix with each inverse must equal the identity to 9
                ' places.
                Dim id = MatrixProduct(a, inv)
                For i = 0 To a.GetUpperBound(0)
                    For j = 0 To a.GetUpperBound(0)
                        Assert.Equal(If(i = j, 1.0, 0.0), id(i, j), 9)
                    Next
                Next
            Next
        Next
        ' The matrix-vector product gives 4 + 7 = 11 and 2 + 6 = 8.
        Assert.Equal(New Double() {11, 8}, MatrixProduct(m, New Double() {1, 1}))
        Assert.Equal(New Double(,) {{4, 2}, {7, 6}}, TransposeMatrix(m))
    End Sub

    <Fact>
    Public Sub TextArrayAndFileHelpers()
        Dim s = "TEXT8:Southern Scenario"
        Dim first As String = ""
        ' The text up to the colon is split off into first, and the rest stays in s.
        Strings_GetNextString(s, first, "COLON")
        Assert.Equal({"TEXT8", "Southern Scenario"}, {first, s})
        ' The empty field between the two commas is dropped.
        Assert.Equal(New String() {"a", "b", "c"}, Strings_SplitStringIntoArray("a,b,,c", ","c))
        Assert.Equal("Hi", Strings_StringBetween("<t>Hi</t>", "<t>", "</t>"))
        Assert.Equal("IAM", Strings_StringAfterString("MODEL=IAM", "MODEL="))
        Assert.Equal("b.txt", Strings_FileNameFromPath("C:\a\b.txt"))
        Assert.Equal("---", Strings_Line(3))
        ' Index 28 comes out as "b", the second letter after one full pass of 26.
        Assert.Equal("b", LetterOfAlphabet(28))
        Assert.True(CommaInString("x,y"))

        ' Distinct values come in order of first appearance.
        Assert.Equal(New Integer() {3, 1, 2}, IntegersInArray(New Integer() {3, 1, 3, 2}))
        Assert.Equal(2, Arrays_IndexOfStringBeginningWithString(New String() {"x", "ab", "abc"}, "abc"))
        ' The search text is trimmed before matching, and "ab" does not begin with "abc".
        Assert.Equal(1, Arrays_IndexOfStringBeginningWithString(New String() {"x", "abc"}, " ab "))
        Assert.Equal("ID=7", Arrays_StringFromArrayBeginningWith(New String() {"ID=0", "ID=7"}, "ID="))
        Dim list = {"a", "b", "c"}
        RemoveStringFromArray(list, 1)
        Assert.Equal(New String() {"a", "c"}, list)
        Assert.Equal(9, MaxArray(New Integer() {4, 9, 2}))

        Dim path = System.IO.Path.GetTempFileName()
        Files_MakeTextFile(path)
        Assert.True(Files_WriteToFile(path, "one" & vbCrLf & vbCrLf & "  two  "))
        ' The second write appends to the first, so "three" follows the earlier text.
        Assert.True(Files_WriteToFile(path, vbCrLf & "three"))
        Dim lines() As String = Nothing
        Assert.True(Files_ReadArrayFromFilePath(path, lines))
        ' Blank lines are removed and the remaining entries trimmed, so "  two  " becomes "two".
        Files_RemoveBlankLinesFromArray(lines)
        Assert.Equal(New String() {"one", "two", "three"}, lines)
        Dim text As String = ""
        Assert.True(Files_GetTextOfFile(path, text))
        Assert.StartsWith("one", text)
        ' Making the file again empties it, so reading it gives no lines.
        Files_MakeTextFile(path)
        Assert.True(Files_ReadArrayFromFilePath(path, lines))
        Assert.Empty(lines)
        ' Under Mono XDG_DESKTOP_DIR names the desktop, so the log goes to a folder of the test's.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", System.IO.Path.Combine(System.IO.Path.GetTempPath(), "desktop"))
        Dim log = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "log.txt")
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(log))
        ClearDesktopLog()
        WriteToDesktopLog("logged")
        Assert.Equal("logged", System.IO.File.ReadAllText(log).Trim())

        ' Zero does not count as positive.
        Assert.True(PositiveNumber(0.1))
        Assert.False(PositiveNumber(0))
        Assert.True(IntegerIsOdd(-3))
        Assert.True(IntegerIsEven(4))
    End Sub
End Class
