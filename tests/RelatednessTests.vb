Imports prisanix
Imports Xunit

Public Class RelatednessTests

    <Fact>
    Public Sub ParentageChecksAndTransmission()
        ' One shared allele is enough for a parent–offspring pair, no shared allele excludes it,
        ' and a missing allele (-1) cannot exclude.
        Assert.True(ParentagePairPossible(1, 2, 2, 3))
        Assert.False(ParentagePairPossible(1, 2, 3, 4))
        Assert.True(ParentagePairPossible(1, -1, 3, 4))
        Assert.True(ParentageTripletPossible(1, 2, 2, 3, 3, 4))
        ' Here a 1/2 genotype cannot come from the pairs 1/2 and 3/4 together, since each side
        ' must supply one allele.
        Assert.False(ParentageTripletPossible(1, 2, 1, 2, 3, 4))
        Assert.True(ParentageTripletPossible(-1, -1, 2, 3, 3, 4))
        Assert.Equal(2, AlleleShared(1, 2, 3, 2))
        ' Parents 1/2 and 3/4 give the offspring 1/3 with probability ½ × ½. Homozygous parents
        ' 1/1 and 2/2 can only produce 1/2.
        Assert.Equal(0.25, TransmissionProbability(1, 2, 3, 4, 1, 3))
        Assert.Equal(1.0, TransmissionProbability(1, 1, 2, 2, 1, 2))
        Assert.Equal(0.0, TransmissionProbability(1, 1, 2, 2, 1, 1))
        ' The known parent comes first, then the offspring, then the offspring allele frequencies.
        ' For offspring 1/2 from parent 1/2 this gives 0.5·0.3 + 0.5·0.2 = 0.25. From parent 1/1
        ' the unknown parent must supply allele 2, which gives 0.3.
        Assert.Equal(0.25, TransmissionProbability_OneParentUnknown(1, 2, 1, 2, 0.2, 0.3), 9)
        Assert.Equal(0.3, TransmissionProbability_OneParentUnknown(1, 1, 1, 2, 0.2, 0.3), 9)
    End Sub

    <Fact>
    Public Sub LodScoreOfParentage()
        ' Juvenile 1/2 from parent 1/3: 0.5 * 0.3 against 2 * 0.2 * 0.3 for an unrelated one.
        Assert.Equal(Math.Log(1.25), LODParentage(1, 2, 1, 3, 0.2, 0.3, 0.2, 0.1), 9)
        ' The 1/1 juvenile gets 1 from the 1/3 parent with probability 0.5, times 0.2 from the
        ' other parent. That is 0.1, set against 0.2² = 0.04 for an unrelated pair.
        Assert.Equal(Math.Log(0.5 * 0.2 / 0.04), LODParentage(1, 1, 1, 3, 0.2, 0.2, 0.2, 0.1), 9)
        ' With no shared allele parentage is impossible, while a missing allele adds no
        ' information and scores 0.
        Assert.Equal(Double.NegativeInfinity, LODParentage(1, 2, 3, 4, 0.2, 0.3, 0.1, 0.1))
        Assert.Equal(0.0, LODParentage(-1, 2, 3, 4, 0.2, 0.3, 0.1, 0.1))
    End Sub

    <Fact>
    Public Sub GenotypeProbabilitiesOfRelatives()
        ' With all four alleles the same, each identical-by-descent allele drops one factor of p:
        ' p⁴ for unrelated pairs, p³ for parent–offspring and p² for twins.
        Assert.Equal(0.3 ^ 4, ProbGenotypesInRelatives("UNRELATED", 1, 1, 1, 1, 0.3, 0.3, 0.3, 0.3), 12)
        Assert.Equal(0.3 ^ 3, ProbGenotypesInRelatives("PARENTOFFSPRING", 1, 1, 1, 1, 0.3, 0.3, 0.3, 0.3), 12)
        Assert.Equal(0.3 ^ 2, ProbGenotypesInRelatives("TWIN", 1, 1, 1, 1, 0.3, 0.3, 0.3, 0.3), 12)
        Assert.Equal(1.0, LikelihoodDeltaOneLocus_NoInbreeding(New Double() {1, 0, 0}, 1, -1, 1, 1, 0.3, 0.3, 0.3, 0.3))
        ' An unrecognised relationship name raises an exception instead of returning a value.
        Assert.Throws(Of Exception)(Function() ProbGenotypesInRelatives("COUSINS", 1, 1, 1, 1, 0.3, 0.3, 0.3, 0.3))
    End Sub

    <Fact>
    Public Sub GenotypeCasesAndSharingIndices()
        Dim quads = {({1, 1, 1, 1}), ({1, 1, 2, 2}), ({1, 1, 1, 2}), ({1, 1, 2, 3}), ({1, 2, 2, 1}), ({1, 2, 1, 3}), ({1, 2, 3, 4}), ({2, 1, 1, 1})}
        Dim cases = quads.Select(Function(q) GenotypeCase(q(0), q(1), q(2), q(3))).ToArray()
        ' The unordered case ignores which individual holds which genotype, so 2/1 with 1/1 falls
        ' in the same case as 1/1 with 1/2.
        Assert.Equal(New Integer() {1, 2, 3, 4, 5, 6, 7, 3}, cases)
        ' The ordered version splits those swapped pairs, giving 3 vs 4 and 5 vs 6, for nine
        ' cases.
        Assert.Equal(New Integer() {1, 2, 3, 4, 5, 6, 7, 8, 9},
                     {GenotypeCaseOrdered(1, 1, 1, 1), GenotypeCaseOrdered(1, 1, 2, 2), GenotypeCaseOrdered(1, 1, 1, 2),
                      GenotypeCaseOrdered(1, 2, 2, 2), GenotypeCaseOrdered(1, 1, 2, 3), GenotypeCaseOrdered(1, 2, 3, 3),
                      GenotypeCaseOrdered(1, 2, 2, 1), GenotypeCaseOrdered(1, 2, 1, 3), GenotypeCaseOrdered(1, 2, 3, 4)})
        ' Similarity and sharing ignore allele order within a genotype, so 1/2 and 2/1 match
        ' completely.
        Assert.Equal(0.25, AlleleSharingIndex(1, 2, 1, 3))
        Assert.Equal(1.0, SimilarityIndex(1, 2, 2, 1))
        Assert.Equal(2, NAllelesShared(1, 2, 2, 1))
        Assert.Equal(1, NAllelesSharedBetweenGenotypes(1, 2, 2, 3))
        Assert.Equal(2, NMismatchesBetweenGenotypes(1, 2, 3, 4))
    End Sub

    <Fact>
    Public Sub ErrorModelAndDrift()
        ' For a homozygous and a heterozygous latent genotype, summing over all six unordered
        ' observed genotypes of three alleles must give 1.
        For Each latent In {({0, 0}), ({0, 1})}
            Dim total As Double = 0
            For u = 0 To 2
                For v = u To 2
                    total += PObsGenotypeFromLatent_Wang(latent(0), latent(1), u, v, 3, 0.1, 0.05)
                Next
            Next
            Assert.Equal(1.0, total, 9)
        Next
        Dim f = {0.5, 0.3, 0.2}
        ' Drifting with 10 leaves every frequency a multiple of 1/10, still summing to 1.
        GeneticDrift(f, 10)
        Assert.Equal(1.0, f.Sum(), 9)
        Assert.True(f.All(Function(x) Math.Abs(x * 10 - Math.Round(x * 10)) < 0.000000001))
    End Sub
End Class
