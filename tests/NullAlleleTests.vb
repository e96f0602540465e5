Imports prisanix
Imports Xunit

''' <summary>
''' Tests of null-allele estimation by EM, in one simulated sample and in each sample of a GENEPOP
''' file.
''' </summary>
Public Class NullAlleleTests

    <Fact>
    Public Sub EstimatesNullAlleleFrequencyInASimulatedSample()
        Dim s As New GenotypesInSample_WithNulls
        s.SimulateGenotypesFromBrokenStickAlleleFrequenices_WithNullAllele(1000, 2, 4, 0.05)
        ' Only locus 0 is marked as having a null, so the estimate for locus 1 is exactly 0.
        s.NullPresent = New Boolean() {True, False}
        Dim nulls = s.EstimateNullAlleleFrequencies_EM()
        ' The EM estimate must fall within 0.15 of the null frequency used in the simulation.
        Assert.InRange(nulls(0), s.NullFrequencyParametric(0) - 0.15, s.NullFrequencyParametric(0) + 0.15)
        Assert.Equal(0.0, nulls(1))
        Assert.Contains("NULL" & vbTab, s.AlleleFrequenciesWithNullToString())
        ' A draw returns either an allele index or -1 for the null.
        Assert.InRange(s.DrawRandomAllele(0), -1, s.NAlleles(0) - 1)
    End Sub

    <Fact>
    Public Sub ASecondSimulationCountsItsOwnGenotypes()
        Dim s As New GenotypesInSample_WithNulls
        s.SimulateGenotypesFromBrokenStickAlleleFrequenices_WithNullAllele(30, 1, 3, 0)
        Dim first = s.GenotypeCounts
        ' The second simulation reuses the object. Its genotype counts must total only the
        ' individuals this run typed, those whose first allele is not -1.
        s.SimulateGenotypesFromBrokenStickAlleleFrequenices_WithNullAllele(200, 1, 3, 0)
        Dim typed = 0
        For i = 0 To 199
            If s.Genotypes(i, 0, 0) <> -1 Then typed += 1
        Next
        Dim counted = 0
        For Each c In s.GenotypeCounts
            counted += c
        Next
        Assert.Equal(typed, counted)
    End Sub

    <Fact>
    Public Sub EstimatesNullAllelesInEachSampleOfAGenepopFile()
        Dim s As New GenotypesInSamples_WithNulls
        ' The first sample has two blank individuals and a shortage of heterozygotes, while the
        ' second has neither. The first sample's null estimate must therefore be the larger.
        Assert.True(s.ReadGENEPOPFile(WriteTemp("t", "A", "POP",
            "a, 0101", "b, 0101", "c, 0202", "d, 0202", "e, 0000", "f, 0000", "g, 0102",
            "POP", "h, 0102", "i, 0102", "j, 0101", "k, 0202")))
        s.NullPresent = New Boolean() {True}
        Dim nulls = s.EstimateNullAlleleFrequencies_EM()
        Assert.True(nulls(0, 0) > nulls(1, 0))
        Assert.Contains("0.", s.AlleleFrequenciesToStringWithNulls())
    End Sub
End Class
