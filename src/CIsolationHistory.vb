''' <summary>
''' Holds one simulated population history: the sampled populations plus the ancestral
''' populations that join them.
''' </summary>
Public Class CIsolationHistory
    Public ID As String
    Public NSamples As Integer

    '  Note that TimePeriod[0] is the present - the earliest time period. While Ancestral populations occur only in Timeperiods 1 of higher, NSamples occur in each TimePeriod.
    '  However, the sampled populations in TimePeriod[i] will be reduced in number by the previous ancestral populations. So NSamples << NSamples*i
    Public Ne As Integer
    Public NTimePeriods As Integer
    Public TimePeriods() As Integer
    Public NPopsTotal As Integer
    Public Structure AncestralPopulation
        Public TimePeriod As Integer
        Public PopIndex As Integer      'which population it is within the time period
        Public NDescendantPopulations As Integer
        Public DescendantPopulations() As Integer       'They may be from the sampled populations or other Ancestral populations
    End Structure
    Public AncestralPopulations As New Collection
    Public u As Double
    Public MutationModel As String
    Public NLoci As Integer
    Public SampleSizes() As Integer

    Public Sub MakeIsoHist_PerfectBifurcatingTree(ByVal mmNPops As Integer, ByVal mmNe As Integer, ByVal mmNLoci As Integer, ByVal mmN As Integer, ByVal mmMutationModel As String, ByVal mmu As Double, ByVal ParamArray mmTimes() As Integer)
        'mmTimes = collection of times between i and i+1 ; NTimes = 4, then mmTimes = time between pop in time period 0 and time period 1, 1 and 2, 2 and 3
        'mmN = number of individuals in each sampled population
        Debug.Assert(mmNPops >= 2)
        Debug.Assert(mmNLoci >= 1)
        Debug.Assert(mmu > 0)
        Debug.Assert(mmMutationModel = "IAM" Or mmMutationModel = "SSM" Or mmMutationModel = "K_IAM")
        Debug.Assert(Arrays_Sum(mmTimes) > 0)

        Dim i, j, Ancestor_j, PopIndex, TimePeriod, DescendantPopNum As Integer
        ' NPopsInPeriod counts the populations in each time period; the TimePeriods field is later
        ' given the shifted times. The local SampleSizes shadows the field of the same name.
        Dim NPopsInPeriod(), SampleSizes() As Integer
        'define number of TimePeriods AKA Number of Generations
        NTimePeriods = Math.Log(mmNPops) / Math.Log(2) + 1
        Debug.Assert(2 ^ (NTimePeriods - 1) = mmNPops)
        Debug.Assert(NTimePeriods - 1 = mmTimes.Length)
        'Make IsoPopHist - assume perfect binary tree - equal splits at each node, equal sample sizes at each present-day node
        ReDim NPopsInPeriod(NTimePeriods - 1)   'number of time periods
        NPopsInPeriod(0) = mmNPops
        For i = 1 To NTimePeriods - 1       'each time period, counting from 0
            NPopsInPeriod(i) = NPopsInPeriod(i - 1) / 2
        Next i

        ' Shifting right makes mmTimes(j) the time from period j - 1 to period j, with the
        ' present at 0. For example, (10, 20, 30) becomes (0, 10, 20, 30).
        ReDim Preserve mmTimes(NTimePeriods - 1)
        For j = NTimePeriods - 1 To 1 Step -1
            mmTimes(j) = mmTimes(j - 1)
        Next j
        mmTimes(0) = 0

        'we must index pops going from backwards in time to forwards in time, into linear format starting with time period 0 then 1, etc.
        'Index the intermediate populations arbitarily
        Dim TempAP As AncestralPopulation
        ' Sampled populations keep indices 0 to mmNPops - 1 and ancestors follow. For 4
        ' sampled populations, ancestors are 4 and 5 in period 1 and 6 in period 2.
        PopIndex = mmNPops          'counter of total number of populations - used as an index
        ' Each ancestor takes the next two unused indices. This works because ancestors are
        ' numbered in the order they are consumed: 0,1 go to 4; 2,3 to 5; 4,5 to 6.
        DescendantPopNum = 0        'counter for index of descendant populations, which start with index 0
        AncestralPopulations.Clear()
        For TimePeriod = 1 To NTimePeriods - 1      'loop through times from time period 1
            For Ancestor_j = 1 To NPopsInPeriod(TimePeriod)           'loop through each intermediate population in that time period
                TempAP = New AncestralPopulation
                ReDim TempAP.DescendantPopulations(1)
                TempAP.PopIndex = PopIndex
                PopIndex = PopIndex + 1
                TempAP.TimePeriod = TimePeriod
                TempAP.NDescendantPopulations = 2
                TempAP.DescendantPopulations(0) = DescendantPopNum
                DescendantPopNum = DescendantPopNum + 1
                TempAP.DescendantPopulations(1) = DescendantPopNum
                DescendantPopNum = DescendantPopNum + 1
                ' The collection is cleared above, so a second call holds only its own tree.
                AncestralPopulations.Add(TempAP)
            Next Ancestor_j
        Next TimePeriod

        ReDim SampleSizes(mmNPops - 1)
        For i = 0 To mmNPops - 1   'assume sample sizes are equal in sampled populations (if not equal then the user is doing someting too complicated)
            SampleSizes(i) = mmN
        Next i

        With Me
            .u = mmu
            .NLoci = mmNLoci
            .MutationModel = mmMutationModel
            .TimePeriods = mmTimes
            ' This is n sampled populations plus n - 1 ancestors, so 8 gives 15.
            .NPopsTotal = 2 * mmNPops - 1
            .Ne = mmNe
            .NSamples = mmNPops
            .SampleSizes = SampleSizes
        End With
    End Sub
End Class
