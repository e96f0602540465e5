Imports prisanix
Imports Xunit

''' <summary>
''' Tests that read migration histories and build them in code, then simulate coalescent genotypes
''' from migration and isolation histories.
''' </summary>
Public Class CoalescentTests

    ''' <summary>
    ''' Writes a two-deme history file: three loci, per-deme gene counts, a line of Ne per deme, and
    ''' one row of the migration matrix M per deme.
    ''' </summary>
    Private Function HistoryFile(model As String, rate As String) As String
        Return WriteTemp("Migration history", "ID=two demes", "NUMBER OF SAMPLES=2", "NUMBER OF LOCI=3",
                         "MUTATION MODEL=" & model, "MUTATION RATE=" & rate, "NUMBER OF GENES SAMPLED=9,20",
                         "BEGIN Ne", "A 500", "B 1000",
                         "BEGIN M", "A 0 0.001", "B 0.002 0")
    End Function

    <Fact>
    Public Sub ReadsAMigrationHistoryFileAndSimulatesFromIt()
        Dim h As New CMigrationHistory
        ' The rate text "10^-3" is parsed to 0.001.
        Assert.True(h.ReadMigrationEvolutionaryHistoryFromFile(HistoryFile("IAM", "10^-3")))
        Assert.Equal("two demes", h.ID)
        Assert.Equal(2, h.NSamples)
        Assert.Equal(3, h.NLoci)
        Assert.Equal("IAM", h.MutationModel)
        Assert.Equal(0.001, h.u, 12)
        Assert.Equal(New Integer() {9, 20}, h.NGenesPerSample)
        Assert.Equal(New Integer() {500, 1000}, h.Ne)
        Assert.Equal(New Double(,) {{0, 0.001}, {0.002, 0}}, h.M)

        Dim s As New CGenotypesInSamples
        Assert.True(s.SimulateCoalescentData_Migration(h))
        ' Nine genes make four individuals; the odd gene is left out of the counts.
        Assert.Equal(New Integer() {4, 10}, s.NIndsPerPop)
        ' Sample 1's 20 genes make 10 individuals, so every one of its loci, including locus 2,
        ' has a sample size of 20.
        Assert.Equal(20, s.SampleSizes(1, 2))
        ' The allele frequencies of sample 0 at locus 0 sum to 1.
        Assert.Equal(1.0, Enumerable.Range(0, s.NAlleles(0)).Sum(Function(a) s.AlleleFrequencies(0, 0, a)), 9)
        Assert.InRange(s.HexpGlobal(), 0.0, 1.0)
        s.ThetaWCPairwise()

        Dim k As New CMigrationHistory
        ' Under K_IAM the rate line carries 4, and each of the three loci ends with exactly four
        ' alleles.
        Assert.True(k.ReadMigrationEvolutionaryHistoryFromFile(HistoryFile("K_IAM", "4")))
        Dim sk As New CGenotypesInSamples
        Assert.True(sk.SimulateCoalescentData_Migration(k))
        Assert.Equal(New Integer() {4, 4, 4}, sk.NAlleles)
    End Sub

    <Fact>
    Public Sub MakesMigrationMatrices()
        Dim h As New CMigrationHistory
        ' Four demes with m = 0.3: each off-diagonal entry is 0.3/3 = 0.1, and the diagonal holds
        ' 0.9.
        h.MakeMigEvoHist_IslandModel(2, 10, 4, 100, 0.3, 0.001, "IAM")
        Assert.Equal(0.1, h.M(0, 3), 9)
        Assert.Equal(0.9, h.M(2, 2), 9)
        ' Nine demes form a 3 × 3 grid. Deme 4 at the centre reaches demes 1, 3, 5 and 7 at 0.2
        ' each. Demes 2 and 3 sit at the end of one row and the start of the next, so M(2, 3) is
        ' 0. Eight demes cannot form a square grid, so that call throws.
        h.MakeMigEvoHist_GridSteppingStones(2, 10, 9, 100, 0.2, 0.001, "IAM")
        Dim row4 = Enumerable.Range(0, 9).Select(Function(j) h.M(4, j)).ToArray()
        Assert.Equal(New Double() {0, 0.2, 0, 0.2, 0, 0.2, 0, 0.2, 0}, row4)
        Assert.Equal(0.0, h.M(2, 3))
        Assert.Throws(Of Exception)(Sub() h.MakeMigEvoHist_GridSteppingStones(2, 10, 8, 100, 0.2, 0.001, "IAM"))
        ' On a line of three demes, the end demes have one neighbour each and the middle deme has
        ' two.
        h.MakeMigEvoHist_LinearSteppingStones(2, 10, 3, 100, 0.05, 0.001, "IAM")
        Assert.Equal(New Double(,) {{0, 0.05, 0}, {0.05, 0, 0.05}, {0, 0.05, 0}}, h.M)
        ' The arbitrary matrix is stored as given, and each sample gets the 10 genes passed in.
        h.MakeMigEvoHist_ArbitraryMigrationMatrix(2, 10, 2, 100, New Double(,) {{0, 0.01}, {0.02, 0}}, 0.001, "IAM")
        Assert.Equal(0.02, h.M(1, 0))
        Assert.Equal(New Integer() {10, 10}, h.NGenesPerSample)
        h.MakeMigEvoHist_IslandModel(2, 10, 2, 100, 0.01, 0.01, "SSM")
        Assert.True(New CGenotypesInSamples().SimulateCoalescentData_Migration(h))
    End Sub

    <Fact>
    Public Sub SimulatesIsolationHistoriesUnderEachMutationModel()
        For Each model In {"IAM", "K_IAM", "SSM"}
            Dim iso As New CIsolationHistory
            ' A perfect bifurcating tree of 4 samples adds 2 + 1 ancestral populations, 7 in all,
            ' with periods starting at 0, 50 and 100. K_IAM takes 3 in place of the rate.
            iso.MakeIsoHist_PerfectBifurcatingTree(4, 100, 2, 9, model, If(model = "K_IAM", 3, 0.01), 50, 100)
            Assert.Equal(New Integer() {0, 50, 100}, iso.TimePeriods)
            Assert.Equal(7, iso.NPopsTotal)
            Assert.Equal(3, iso.AncestralPopulations.Count)
            Dim s As New CGenotypesInSamples
            Assert.True(s.SimulateCoalescentData_Isolation(iso))
            ' Nine genes per sample give 4 individuals each.
            Assert.Equal(New Integer() {4, 4, 4, 4}, s.NIndsPerPop)
            For l = 0 To 1
                Dim sum As Double = 0
                For a = 0 To s.NAlleles(l) - 1
                    sum += s.AlleleFrequencies(0, l, a)
                Next
                Assert.Equal(1.0, sum, 9)
            Next
        Next
    End Sub

    <Fact>
    Public Sub ManyAllelesAndASmallerSecondRun()
        ' With 600 genes and a very high rate every gene carries its own allele.
        Dim big As New CMigrationHistory
        ' Two demes of 300 genes give 600 genes in total. At this rate each gene carries its own
        ' allele.
        big.MakeMigEvoHist_IslandModel(1, 300, 2, 100, 0.1, 1000000.0, "IAM")
        Dim small As New CMigrationHistory
        small.MakeMigEvoHist_IslandModel(1, 6, 2, 100, 0.1, 0.001, "IAM")
        Dim g As New CGenotypesCoalescent
        g.SimulateMigrationData(big)
        Assert.Equal(600, g.MaxNAlleles)
        ' Reusing the same object with 6 genes per deme gives 3 individuals per sample. At most 12
        ' alleles can remain, so nothing from the first run carries over.
        g.SimulateMigrationData(small)
        Assert.Equal(3, g.MaxNIndsPerPop)
        Assert.InRange(g.MaxNAlleles, 1, 12)
    End Sub

    <Fact>
    Public Sub TheOddGeneOfASampleGoesToNoOtherSample()
        ' Samples apart for long share no allele, unless a gene crosses over.
        Dim iso As New CIsolationHistory
        ' Split time 100000 and a migration rate of 1e-9, each with nine genes per sample. The
        ' loop then checks that no allele at any of the 5 loci is counted in both samples.
        iso.MakeIsoHist_PerfectBifurcatingTree(2, 100, 5, 9, "IAM", 0.0001, 100000)
        Dim mig As New CMigrationHistory
        mig.MakeMigEvoHist_IslandModel(5, 9, 2, 100, 0.000000001, 0.0001, "IAM")
        Dim split As New CGenotypesInSamples, islands As New CGenotypesInSamples
        Assert.True(split.SimulateCoalescentData_Isolation(iso))
        Assert.True(islands.SimulateCoalescentData_Migration(mig))
        For Each s In {split, islands}
            For l = 0 To 4
                For a = 0 To s.NAlleles(l) - 1
                    Assert.False(s.AlleleCounts(0, l, a) > 0 And s.AlleleCounts(1, l, a) > 0)
                Next
            Next
        Next
    End Sub
End Class
