Imports prisanix
Imports Xunit

''' <summary>
''' Unit tests for allele counting in a single sample. They cover broken-stick sampling, frequencies
''' and sizes derived from counts set by the caller, and the helpers that add alleles to arrays that
''' grow.
''' </summary>
Public Class AlleleCountsInSampleTests

    <Fact>
    Public Sub SamplesAllelesFromBrokenStickFrequencies()
        Dim s As New AlleleCountsInSample
        ' Locus 0 gets 30 genes spread over at most 3 allele columns. Locus 1 gets 1 gene over 1
        ' column, so its lone gene sits in column 0 with frequency 1.
        s.SampleAllelesFromBrokenStickFrequencies(2, New Integer() {30, 1}, New Integer() {3, 1})
        Assert.Equal(30, s.AlleleCounts(0, 0) + s.AlleleCounts(0, 1) + s.AlleleCounts(0, 2))
        Assert.Equal(1, s.AlleleCounts(1, 0))
        Assert.Equal(1.0, s.AlleleFrequencies(1, 0))
        ' MaxNAlleles is 3, the larger of the two per-locus allele limits passed in.
        Assert.Equal(3, s.MaxNAlleles)
        Dim bothSeen = False
        ' Twenty runs of 100 genes over two alleles. At least one run must give both alleles a
        ' nonzero count, which shows the draw does not put every gene on one allele.
        For i = 1 To 20
            s.SampleAllelesFromBrokenStickFrequencies(1, New Integer() {100}, New Integer() {2})
            If s.AlleleCounts(0, 0) > 0 And s.AlleleCounts(0, 1) > 0 Then bothSeen = True
        Next
        Assert.True(bothSeen)
    End Sub

    <Fact>
    Public Sub CountsFilledInByTheCallerGiveSampleSizesAndFrequencies()
        ' Row 0 sums to 4, so allele 0 has frequency 3/4 = 0.75. Row 1 sums to 8, so allele 2 has
        ' frequency 4/8 = 0.5. NAlleles counts the nonzero columns of each row: 2 and 3.
        Dim counts = New Integer(,) {{3, 1, 0}, {2, 2, 4}}
        Dim s As New AlleleCountsInSample With {.NLoci = 2, .AlleleCounts = counts}
        Assert.Equal(0.75, s.AlleleFrequencies(0, 0))
        Assert.Equal(0.5, s.AlleleFrequencies(1, 2))
        Assert.Equal(New Integer() {4, 8}, s.SampleSizes)
        Assert.Equal(New Integer() {2, 3}, s.NAlleles)
        Assert.Equal(3, New AlleleCountsInSample With {.NLoci = 2, .AlleleCounts = counts}.MaxNAlleles)
    End Sub

    <Fact>
    Public Sub AddsAllelesToGrowingArrays()
        ' The arrays start with room for one allele and are passed by reference, so the helper can
        ' widen them as new IDs arrive.
        Dim na(1) As Integer, ids(1, 0) As String, max As Integer = 1
        Dim counts(0, 1, 0) As Integer, sizes(0, 1) As Integer
        For Each id In {"120", "124", "120"}
            ' At locus 1 of sample 0, "120" arrives twice and "124" once. That gives two alleles,
            ' a count of 2 for the first and a sample size of 3.
            AddAlleleToArrays(0, 1, id, 2, 1, na, ids, max, counts, sizes)
        Next
        Assert.Equal(2, na(1))
        Assert.Equal("124", ids(1, 1))
        Assert.Equal(2, counts(0, 1, 0))
        Assert.Equal(3, sizes(0, 1))

        Dim na1(0) As Integer, ids1(0, 0) As String, max1 As Integer = 1
        Dim counts1(0, 0) As Integer, sizes1(0) As Integer
        ' The return value is the allele's column: the new "07" gets 0 and "09" gets 1. "00"
        ' returns -1 and is not counted, so the sample size stays at 2.
        Assert.Equal(0, AddAlleleToArrays_SingleSample(0, "07", 1, na1, ids1, max1, counts1, sizes1))
        Assert.Equal(1, AddAlleleToArrays_SingleSample(0, "09", 1, na1, ids1, max1, counts1, sizes1))
        Assert.Equal(-1, AddAlleleToArrays_SingleSample(0, "00", 1, na1, ids1, max1, counts1, sizes1))
        Assert.Equal(2, sizes1(0))
    End Sub
End Class
