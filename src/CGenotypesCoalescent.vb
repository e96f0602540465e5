' Simulates samples of diploid genotypes by building one coalescent gene tree per locus, from
' either a migration or an isolation history. Each tree may be mutated, and its tips are
' renumbered into allele indices. Consecutive tip genes are paired into individuals population by
' population, and the result is stored as genotypes, allele counts and frequencies. Each Simulate
' call resets every dimension and array, so the properties reflect only the last run. Population,
' locus and individual names are generated on each call from the current counts.
Imports System.Math

Public Class CGenotypesCoalescent

    Private mID As String

    Private mNPops As Integer
    Private mNLoci As Integer
    Private mNIndsPerPop() As Integer
    Private mMaxNIndsPerPop As Integer
    Private mNAlleles() As Integer
    Private mGenotypes(,,,) As Integer ' elements: Pop#, Ind#, Locus#, Genotype# (0 = 1st gene, 1 = 2nd gene)
    ''' <summary>
    ''' Indexed (population, locus, allele index), like mAlleleCounts; each entry is the count
    ''' divided by that population's sample size.
    ''' </summary>
    Private mAlleleFrequencies(,,) As Double
    Private mAlleleCounts(,,) As Integer
    Private mMaxNAlleles As Integer
    ''' <summary>
    ''' Indexed (population, locus): the number of genes placed in individuals, which is always
    ''' twice the individual count and so always even.
    ''' </summary>
    Private mSampleSizes(,) As Integer

    ReadOnly Property ID() As String
        Get
            Return mID
        End Get
    End Property


    ''' <summary>
    ''' Built fresh from mNPops on each call, so 3 populations give Pop1, Pop2, Pop3. Before any
    ''' simulation mNPops is 0, and the result is an empty array.
    ''' </summary>
    Function PopIDs() As String()
        Dim lPopIDs(mNPops - 1) As String
        Dim p As Integer
        For p = 0 To mNPops - 1
            lPopIDs(p) = "Pop" & CStr(p + 1)
        Next p
        Return lPopIDs
    End Function

    Function LocusNames() As String()
        Dim lLocusNames(mNLoci - 1) As String
        Dim a As Integer
        For a = 0 To mNLoci - 1
            lLocusNames(a) = "Locus" & CStr(a + 1)
        Next a
        Return lLocusNames
    End Function

    ReadOnly Property NPops() As Integer
        Get
            Return mNPops
        End Get
    End Property

    ReadOnly Property NLoci() As Integer
        Get
            Return mNLoci
        End Get
    End Property

    ReadOnly Property NAlleles() As Integer()
        Get
            Return mNAlleles
        End Get
    End Property

    ReadOnly Property MaxNAlleles() As Integer
        Get
            Return mMaxNAlleles
        End Get
    End Property

    ''' <summary>
    ''' Allele index al is shown as al + 1, so a locus with 3 alleles gets IDs 1, 2, 3. Columns past
    ''' NAlleles(l) stay 0, because the table is sized by the largest allele count.
    ''' </summary>
    Function AlleleIDs() As Integer(,)
        Dim al, l As Integer
        Dim lAlleleIDs(mNLoci - 1, mMaxNAlleles - 1) As Integer
        For l = 0 To NLoci - 1
            For al = 0 To NAlleles(l) - 1
                lAlleleIDs(l, al) = al + 1
            Next al
        Next l
        Return lAlleleIDs
    End Function

    ReadOnly Property Genotypes() As Integer(,,,)
        Get
            Return mGenotypes
        End Get
    End Property

    ReadOnly Property NIndsPerPop() As Integer()
        Get
            Return mNIndsPerPop
        End Get
    End Property

    ReadOnly Property MaxNIndsPerPop() As Integer
        Get
            Return mMaxNIndsPerPop
        End Get
    End Property

    ''' <summary>
    ''' Numbering restarts at Ind1 in each population. Cells past NIndsPerPop(p) in smaller
    ''' populations stay Nothing.
    ''' </summary>
    Function IndIDs() As String(,)
        Dim i, p As Integer
        Dim lIndIDs(mNPops - 1, mMaxNIndsPerPop - 1) As String
        For p = 0 To mNPops - 1
            For i = 0 To mNIndsPerPop(p) - 1
                lIndIDs(p, i) = "Ind" & CStr(i + 1)
            Next i
        Next p
        Return lIndIDs
    End Function


    ReadOnly Property SampleSizes() As Integer(,)
        Get
            Return mSampleSizes
        End Get
    End Property


    ReadOnly Property AlleleCounts() As Integer(,,)
        Get
            Return mAlleleCounts
        End Get
    End Property


    ReadOnly Property AlleleFrequencies() As Double(,,)
        Get
            Return mAlleleFrequencies
        End Get
    End Property

    ''' <summary>
    ''' The caller's history supplies the population count, locus count, genes per sample, mutation
    ''' model and rate. The genotype arrays are rebuilt from scratch on each call.
    ''' </summary>
    Sub SimulateMigrationData(ByRef MigHist As CMigrationHistory)
        Dim p, i, l, a As Integer

        'update dimensions
        mNPops = MigHist.NSamples
        mNLoci = MigHist.NLoci
        ReDim mNAlleles(mNLoci - 1)
        ' The number of alleles is unknown until the trees are built, so room is made for allele
        ' indices 0 to 499, widened when a locus has more. The array is trimmed after the last
        ' locus. The maxima start again from 0.
        ReDim mAlleleCounts(NPops - 1, mNLoci - 1, 499)
        mMaxNAlleles = 0
        mMaxNIndsPerPop = 0
        ReDim mSampleSizes(NPops - 1, mNLoci - 1)

        ' assign values to sample sizes
        ReDim mNIndsPerPop(mNPops - 1)
        For p = 0 To mNPops - 1
            ' Int floors the half, so a sample of 7 genes gives 3 individuals using 6 genes.
            mNIndsPerPop(p) = Int(MigHist.NGenesPerSample(p) / 2)
            If mNIndsPerPop(p) > mMaxNIndsPerPop Then mMaxNIndsPerPop = mNIndsPerPop(p)
        Next p
        For p = 0 To mNPops - 1
            For l = 0 To MigHist.NLoci - 1
                ' Counts only genes placed in individuals, so 7 genes give 6. This is the divisor
                ' for the frequencies, so each locus's frequencies within a population sum to 1.
                mSampleSizes(p, l) = 2 * mNIndsPerPop(p)
            Next l
        Next p
        ' Sized by the largest population; in smaller ones the trailing individuals keep 0 for
        ' both genes.
        ReDim mGenotypes(mNPops - 1, mMaxNIndsPerPop - 1, mNLoci - 1, 1)

        Dim lGeneTree As CGeneTree
        Dim last_gi As Integer
        ' Each locus gets its own freshly built tree from the same history.
        For l = 0 To mNLoci - 1
            lGeneTree = New CGeneTree
            lGeneTree.NewCoalescentTree_Migration(MigHist)
            ' Model names must match exactly. Any other value applies no mutation step.
            If MigHist.MutationModel = "K_IAM" Then lGeneTree.MutateK_IAM(MigHist.u)
            If MigHist.MutationModel = "IAM" Then lGeneTree.MutateIAM(MigHist.u)
            If MigHist.MutationModel = "SSM" Then lGeneTree.MutateSSM(MigHist.u)
            ' Each tip value is used directly as the third index of mAlleleCounts, so tip values
            ' must lie in 0 to mNAlleles(l) - 1.
            mNAlleles(l) = lGeneTree.RenumberTreeTips()
            If mNAlleles(l) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(l)
            ' ReDim Preserve may change only the last dimension, which here is the allele one. For
            ' example, 620 alleles widen the array from 500 to 620 columns and keep the earlier
            ' counts.
            If mMaxNAlleles > mAlleleCounts.GetLength(2) Then ReDim Preserve mAlleleCounts(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
            ' Tips are read in order: population 0's genes come first, and each consecutive pair
            ' forms one individual.
            last_gi = 0
            For p = 0 To mNPops - 1
                For i = 0 To mNIndsPerPop(p) - 1
                    ' assign alleles to first gene
                    a = lGeneTree.GeneticIDs(last_gi)
                    mGenotypes(p, i, l, 0) = a
                    mAlleleCounts(p, l, a) = mAlleleCounts(p, l, a) + 1
                    ' assign alleles to second gene
                    last_gi = last_gi + 1
                    a = lGeneTree.GeneticIDs(last_gi)
                    mGenotypes(p, i, l, 1) = a
                    mAlleleCounts(p, l, a) = mAlleleCounts(p, l, a) + 1
                    last_gi = last_gi + 1
                Next i
                ' The odd gene of a sample belongs to no individual and is skipped.
                last_gi = last_gi + MigHist.NGenesPerSample(p) Mod 2
            Next p
            lGeneTree = Nothing
        Next l

        ' Trims the allele dimension to the largest allele count over all loci, which shrinks it
        ' when fewer than 500 alleles were seen.
        ReDim Preserve mAlleleCounts(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
        ReDim mAlleleFrequencies(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
        For p = 0 To mNPops - 1
            For l = 0 To mNLoci - 1
                For a = 0 To mNAlleles(l) - 1
                    ' The / operator on two Integers yields a Double, so 3 copies among 6 genes
                    ' give 0.5 rather than 0.
                    mAlleleFrequencies(p, l, a) = mAlleleCounts(p, l, a) / mSampleSizes(p, l)
                Next a
            Next l
        Next p

    End Sub

    ''' <summary>
    ''' Follows the same steps as SimulateMigrationData, except that the trees are built from an
    ''' isolation history and the genes per population come from IsoHist.SampleSizes.
    ''' </summary>
    Sub SimulateIsolationData(ByRef IsoHist As CIsolationHistory)
        Dim p, i, l, a As Integer

        'update dimensions
        mNPops = IsoHist.NSamples
        mNLoci = IsoHist.NLoci
        ReDim mNAlleles(mNLoci - 1)
        ReDim mAlleleCounts(NPops - 1, mNLoci - 1, 499)
        mMaxNAlleles = 0
        mMaxNIndsPerPop = 0
        ReDim mSampleSizes(NPops - 1, mNLoci - 1)

        ' assign values to sample sizes
        ReDim mNIndsPerPop(mNPops - 1)
        For p = 0 To mNPops - 1
            ' An odd sample size drops one gene here too, so 9 genes give 4 individuals.
            mNIndsPerPop(p) = Int(IsoHist.SampleSizes(p) / 2)
            If mNIndsPerPop(p) > mMaxNIndsPerPop Then mMaxNIndsPerPop = mNIndsPerPop(p)
        Next p
        For p = 0 To mNPops - 1
            For l = 0 To mNLoci - 1
                mSampleSizes(p, l) = 2 * mNIndsPerPop(p)
            Next l
        Next p
        ReDim mGenotypes(mNPops - 1, mMaxNIndsPerPop - 1, mNLoci - 1, 1)

        Dim lGeneTree As CGeneTree
        Dim last_gi As Integer
        For l = 0 To mNLoci - 1
            lGeneTree = New CGeneTree
            lGeneTree.NewCoalescentTree_Isolation(IsoHist)
            ' Model names must match exactly; any other value leaves the tree unmutated.
            If IsoHist.MutationModel = "K_IAM" Then lGeneTree.MutateK_IAM(IsoHist.u)
            If IsoHist.MutationModel = "IAM" Then lGeneTree.MutateIAM(IsoHist.u)
            If IsoHist.MutationModel = "SSM" Then lGeneTree.MutateSSM(IsoHist.u)
            mNAlleles(l) = lGeneTree.RenumberTreeTips()
            If mNAlleles(l) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(l)
            If mMaxNAlleles > mAlleleCounts.GetLength(2) Then ReDim Preserve mAlleleCounts(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
            last_gi = 0
            For p = 0 To mNPops - 1
                For i = 0 To mNIndsPerPop(p) - 1
                    ' assign alleles to first gene
                    a = lGeneTree.GeneticIDs(last_gi)
                    mGenotypes(p, i, l, 0) = a
                    mAlleleCounts(p, l, a) = mAlleleCounts(p, l, a) + 1
                    ' assign alleles to second gene
                    last_gi = last_gi + 1
                    a = lGeneTree.GeneticIDs(last_gi)
                    mGenotypes(p, i, l, 1) = a
                    mAlleleCounts(p, l, a) = mAlleleCounts(p, l, a) + 1
                    last_gi = last_gi + 1
                Next i
                ' Adds 1 only for an odd sample size, skipping the gene that belongs to no
                ' individual.
                last_gi = last_gi + IsoHist.SampleSizes(p) Mod 2
            Next p
            lGeneTree = Nothing
        Next l

        ReDim Preserve mAlleleCounts(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
        ReDim mAlleleFrequencies(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
        For p = 0 To mNPops - 1
            For l = 0 To mNLoci - 1
                For a = 0 To mNAlleles(l) - 1
                    mAlleleFrequencies(p, l, a) = mAlleleCounts(p, l, a) / mSampleSizes(p, l)
                Next a
            Next l
        Next p

    End Sub


End Class
