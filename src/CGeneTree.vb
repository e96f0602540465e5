Public Class CGeneTree

    Public ID As String

    ''' <summary>Number of nodes (tips + internal nodes).</summary>
    Public NNodes As Integer

    ''' <summary>Node times</summary>
    Public Times() As Double

    ''' <summary>Node ancestors</summary>
    Public Ancestors() As Integer

    ''' <summary>Node genetic IDs</summary>
    Public GeneticIDs() As Integer

    ''' <summary>Creates a NEXUS tree string from a distance matrix using the Neighbour_joining algorithm of Saitou and Nei (1987)</summary>
    Public Function NJTreeNexusString(ByRef dij(,) As Double) As String
        Dim i, j As Integer
        Dim CurrentNumberOfSequences As Integer
        Dim TotalDistance() As Double
        Dim minimum As Double
        Dim mini As Integer, mink As Integer
        Dim dstar(,) As Double
        Dim dij2(,) As Double
        Dim k As Integer
        Dim i2, j2 As Integer

        ' Only the lower triangle of the input (row > column) is read and mirrored. The input's
        ' diagonal and upper triangle are ignored, and dij3 starts with a zero diagonal.
        Dim NInputSeqs As Integer = UBound(dij) + 1
        Dim dij3(NInputSeqs - 1, NInputSeqs - 1) As Double
        For j = 0 To NInputSeqs - 1
            For i = j + 1 To NInputSeqs - 1
                dij3(i, j) = dij(i, j)
                dij3(j, i) = dij(i, j)

            Next
        Next

        Dim speciesnames() As String = New String(NInputSeqs - 1) {}
        '------------------------------------------------------------------
        'write out sequence IDs
        For j = 0 To NInputSeqs - 1
            speciesnames(j) = CStr(j)
        Next

        CurrentNumberOfSequences = NInputSeqs

        ' Each pass appends one cluster and removes two, so after NInputSeqs - 2 passes exactly
        ' two clusters are left for the final join below.
        For i = 0 To NInputSeqs - 3

            'generate a vector of total distance
            'between a node and all other nodes

            ReDim TotalDistance(CurrentNumberOfSequences - 1)
            For j = 0 To CurrentNumberOfSequences - 1
                ' Every cluster's distance to itself must be zero. Any other value raises.
                If dij3(j, j) <> 0 Then
                    Err.Raise(9999)
                End If
                For k = 0 To CurrentNumberOfSequences - 1
                    TotalDistance(j) = TotalDistance(j) + dij3(j, k)
                Next
            Next

            'calculate dij from the total distance vector
            ReDim dij2(CurrentNumberOfSequences - 1, CurrentNumberOfSequences - 1)
            ' 9999 acts as a sentinel. If every Q value is 9999 or larger, no pair is chosen and
            ' the check below raises.
            minimum = 9999
            For j = 0 To CurrentNumberOfSequences - 1
                For k = j + 1 To CurrentNumberOfSequences - 1
                    'note that minimum dij or mink <> min du(i,j)
                    dij2(j, k) = dij3(j, k) - (TotalDistance(j) + TotalDistance(k)) / (CurrentNumberOfSequences - 2)

                    'select the smallest dij2(j,k)

                    'note that minimum dij or mink <> min du(i,j)
                    If dij2(j, k) < minimum Then
                        mini = j
                        mink = k
                        minimum = dij2(j, k)
                    End If
                Next
            Next
            If minimum = 9999 Then Err.Raise(9999, , "Can't find minimum rate selected distance.")

            'calcuate age of node
            Dim agei As Double = dij3(mini, mink) / 2 + (TotalDistance(mini) - TotalDistance(mink)) / (2 * (CurrentNumberOfSequences - 2))
            Dim agej As Double = dij3(mini, mink) - agei

            'write new cluster
            Dim NewNode As String
            ' Labels are compared as text, so "10" sorts before "2". Each branch length stays
            ' attached to its own child whichever order is used.
            If speciesnames(mini) < speciesnames(mink) Then
                NewNode = "(" & speciesnames(mini)
                NewNode += ":" & CStr(agei)
                NewNode += ", " & speciesnames(mink)
                NewNode += ":" & CStr(agej)
                NewNode += ")"
            Else
                NewNode = "(" & speciesnames(mink) & ":"
                NewNode += CStr(agej) & ", "
                NewNode += speciesnames(mini)
                NewNode += ":" & CStr(agei)
                NewNode += ")"
            End If

            'remove old rows and add new row
            CurrentNumberOfSequences += 1
            ReDim Preserve speciesnames(CurrentNumberOfSequences - 1)
            speciesnames(CurrentNumberOfSequences - 1) = NewNode

            'calculate new dij matrix
            ReDim dstar(CurrentNumberOfSequences - 1, CurrentNumberOfSequences - 1)
            For j = 0 To CurrentNumberOfSequences - 2
                For k = 0 To CurrentNumberOfSequences - 2
                    dstar(j, k) = dij3(j, k)
                Next
            Next

            For k = 0 To CurrentNumberOfSequences - 2
                ' The distance from the new node to each remaining cluster k is (d(i,k) + d(j,k) -
                ' d(i,j)) / 2. With 5, 7 and 4 this gives 4. The diagonal stays zero, which the
                ' check at the top of the next pass requires.
                dstar(k, CurrentNumberOfSequences - 1) = (dstar(mini, k) + dstar(mink, k) - dstar(mini, mink)) / 2
                dstar(CurrentNumberOfSequences - 1, k) = dstar(k, CurrentNumberOfSequences - 1)
            Next

            'delete columns and rows from dstar subject to
            'removed + 1
            If mini > mink Then
                'shift cols and rows to left
                For j = mini To CurrentNumberOfSequences - 2
                    ' The higher of the two indices is removed first, so the lower index still
                    ' names the same entry when it is removed.
                    speciesnames(j) = speciesnames(j + 1)
                Next
                For j = mink To CurrentNumberOfSequences - 3
                    speciesnames(j) = speciesnames(j + 1)
                Next
            Else
                'shift cols and rows to left
                For j = mink To CurrentNumberOfSequences - 2
                    speciesnames(j) = speciesnames(j + 1)
                Next
                For j = mini To CurrentNumberOfSequences - 3
                    speciesnames(j) = speciesnames(j + 1)
                Next
            End If
            ReDim Preserve speciesnames(CurrentNumberOfSequences - 1)

            CurrentNumberOfSequences = CurrentNumberOfSequences - 2
            ReDim dij3(CurrentNumberOfSequences - 1, CurrentNumberOfSequences - 1)
            i2 = 0
            j2 = 0
            ' Copies dstar into the smaller matrix, skipping rows and columns mini and mink in
            ' their original order. New indices therefore line up with the shifted speciesnames.
            ' The bound CurrentNumberOfSequences + 1 is the last index of dstar after the count
            ' drops by two.
            For j = 0 To CurrentNumberOfSequences + 1
                If j = mini Or j = mink Then GoTo NextJ
                i2 += 1
                j2 = 0
                For k = 0 To CurrentNumberOfSequences + 1
                    If k = mini Or k = mink Then GoTo nextk
                    j2 += 1
                    dij3(i2 - 1, j2 - 1) = dstar(j, k)
nextk:
                Next
NextJ:
            Next
        Next

        ' The last two clusters are joined with the remaining distance split between the two
        ' branches.
        Dim LastU As Double = dij3(0, 1) / 2

        Dim NewTree As String
        If speciesnames(0) < speciesnames(1) Then
            NewTree = "(" & speciesnames(0)
            NewTree = NewTree & ":" & CStr(LastU)
            NewTree = NewTree & ", " & speciesnames(1)
            NewTree = NewTree & ":" & CStr(LastU)
            NewTree = NewTree & ")"
        Else
            NewTree = "(" & speciesnames(1)
            NewTree = NewTree & ":" & CStr(LastU)
            NewTree = NewTree & ", " & speciesnames(0)
            NewTree = NewTree & ":" & CStr(LastU)
            NewTree = NewTree & ")"
        End If

        Return NewTree
    End Function

    ''' <summary>Returns a string in Newick format for tree.</summary>
    Public Function NewickString() As String
        Dim sstart(NNodes - 1) As String
        Dim i As Integer
        Dim parent As Integer
        Dim ages1 As Double
        Dim ages2 As Double
        Dim Age1 As String
        Dim Age2 As String
        Dim Terminalnode1 As String
        Dim Terminalnode2 As String
        Dim Br1(NNodes - 1) As Integer
        Dim Br2(NNodes - 1) As Integer

        For i = 0 To NNodes - 1
            Br1(i) = -1
            Br2(i) = -1
        Next

        ' Every node except the root (index NNodes - 1) has a parent. The lower-numbered child
        ' goes into Br1 and the other into Br2.
        For i = 0 To NNodes - 2
            parent = Ancestors(i)
            If Br1(parent) = -1 Then
                Br1(parent) = i
            Else
                Br2(parent) = i
            End If
        Next

        For i = 0 To NTips() - 1
            sstart(i) = CStr(i)
        Next

        ' Internal nodes get higher numbers than their children, so ascending order guarantees
        ' both child strings are already built. Each branch length is parent time minus child
        ' time, giving for example "(0:1.2500,1:1.2500)".
        For i = NTips() To NNodes - 1
            ages1 = Me.Times(i) - Times(Br1(i))
            ages2 = Times(i) - Times(Br2(i))
            Age1 = Format(ages1, "0.0000")
            Age2 = Format(ages2, "0.0000")
            Terminalnode1 = sstart(Br1(i))
            Terminalnode2 = sstart(Br2(i))
            NewickString = "(" & Terminalnode1 & ":" & Age1 & "," & Terminalnode2 & ":" & Age2 & ")"
            sstart(i) = NewickString
        Next

        ' The root has the highest index, so the last string built is the whole tree.
        Return NewickString
    End Function

    ''' <summary>Finds the most recent ancestor between two tips assumed to have the same lineage.</summary>
    Public Function MostRecentCommonAncestor(ByVal node1 As Integer, ByVal node2 As Integer) As Integer
        Dim MRCA As Integer
        Dim Ancestor1 As Integer
        Dim Ancestor2 As Integer
        Dim AncestorTime1 As Double
        Dim AncestorTime2 As Double
        Ancestor1 = Ancestors(node1)
        Ancestor2 = Ancestors(node2)
        AncestorTime1 = Times(Ancestor1)
        AncestorTime2 = Times(Ancestor2)
        ' Two different parents of the same age give no way to choose which side to climb, so this
        ' raises.
        If Ancestor1 <> Ancestor2 And AncestorTime1 = AncestorTime2 Then Err.Raise(9999)

        ' Otherwise the side whose parent is younger climbs one step and the search repeats. Ages
        ' grow toward the root, so the walk ends at the shared ancestor.
        If Ancestor1 = Ancestor2 Then
            MRCA = Ancestor1
        ElseIf AncestorTime1 < AncestorTime2 Then
            MRCA = Me.MostRecentCommonAncestor(Ancestor1, node2)
        ElseIf AncestorTime2 < AncestorTime1 Then
            MRCA = Me.MostRecentCommonAncestor(Ancestor2, node1)
        Else
            'AncestorTime1 and AncestorTime2 have to be unequal
        End If

        Return MRCA
    End Function

    ''' <summary>Computes a distance matrix based on an ultrametric tree.</summary>
    Public Function DistanceMatrixTree() As Double(,)
        Dim NTips As Integer = Me.NTips
        Dim MRCA As Integer
        Dim dij(,) As Double
        Dim i As Integer
        Dim j As Integer
        Dim CurrentAge As Double

        ReDim dij(NTips - 1, NTips - 1)

        ' The diagonal stays 0.
        For i = 0 To NTips - 1
            For j = i + 1 To NTips - 1
                MRCA = MostRecentCommonAncestor(i, j)
                CurrentAge = Times(MRCA)
                dij(i, j) = 2 * CurrentAge
                dij(j, i) = dij(i, j)
            Next
        Next

        Return dij
    End Function

    ''' <summary>Assuming that a tree has only internal nodes and tips, computes the number of tips.</summary>
    Public Function NTips() As Integer
        ' A tree whose internal nodes all have two children has 2n - 1 nodes for n tips. For
        ' example, 7 nodes gives 4 tips.
        NTips = (Me.NNodes + 1) / 2
        Return NTips
    End Function

    ''' <summary>Returns the number of alleles at the tips of the tree.</summary>
    Public Function NAllelesAtTreeTips(Optional ByVal CountGene() As Boolean = Nothing) As Integer
        Dim i, GeneticID As Integer
        ' Genetic IDs at tips must lie in 0..999 to index this table.
        Dim GenesAtTips(999) As Boolean
        Dim MaxID As Integer
        Dim NAllelesAtTipsCount As Integer
        Dim NTips As Integer = (Me.NNodes + 1) / 2
        If NTips = 0 Then
            Err.Raise(9999)
        End If

        'find max genetic id
        If CountGene Is Nothing Then
            For i = 0 To NTips - 1
                GeneticID = GeneticIDs(i)
                If GeneticID > MaxID Then MaxID = GeneticID
                GenesAtTips(GeneticID) = True
            Next
        End If
        ' CountGene is indexed by tip. Only tips marked True add their allele.
        If CountGene IsNot Nothing Then
            'conditionally count genes
            For i = 0 To NTips - 1
                If CountGene(i) Then            'note: count will only matter if tips are PSMs
                    GeneticID = GeneticIDs(i)
                    If GeneticID > MaxID Then MaxID = GeneticID
                    GenesAtTips(GeneticID) = True
                End If
            Next
        End If

        'count genes
        For i = 0 To MaxID
            If GenesAtTips(i) Then NAllelesAtTipsCount += 1
        Next i

        Return NAllelesAtTipsCount
    End Function

    ''' <summary>Number 1 through NTips in original order.</summary>
    ''' <param name="SampleSizes">This is vector of sample sizes in ascending order.</param>
    Public Sub RandomizeGeneticIDs(ByRef SampleSizes() As Integer)

        Dim i, i2 As Integer
        Dim RI As Integer
        Dim blockstart, blockend As Integer
        Dim NStrata As Integer = SampleSizes.Length
        blockstart = 0
        blockend = SampleSizes(0) - 1
        For i = 0 To NStrata - 1
            If i > 0 Then
                blockstart += SampleSizes(i - 1)
                blockend += SampleSizes(i)
            End If
            For i2 = blockstart To blockend
                'random choose new position (between minsiteindex and i)
                RI = RandomNumbers.RandomInteger(blockstart, i2)
                Sorting.SwapIntegers(GeneticIDs(i2), GeneticIDs(RI))
            Next
        Next

    End Sub

    ''' <summary>Dimensions a node history array using the total number of nodes given (tips + internal nodes).</summary>
    Public Sub Dimension(ByVal NTotalNodes As Integer)
        ReDim Times(NTotalNodes - 1)
        ReDim Ancestors(NTotalNodes - 1)
        ReDim GeneticIDs(NTotalNodes - 1)
    End Sub

    ''' <summary>Dimensions arrays and initializes NNodes.</summary>
    Public Sub PrepareTreeArrays(ByVal mmNSamples As Integer, ByVal mmNSampleSizes() As Integer)

        Dim i As Integer
        Dim NNodes As Integer

        ' Raises if NNodes is already set, so the arrays are prepared only once per tree.
        If Me.NNodes > 0 Then Err.Raise(9999)

        'Determine the size that Times, Ancestors, and GeneticIDs need to be.
        NNodes = 0
        For i = 0 To mmNSamples - 1
            NNodes += mmNSampleSizes(i)
        Next

        ' n sampled genes give 2n - 1 nodes. Sample sizes 3 and 2 give 5 tips, 9 nodes, and a top
        ' index of 8. A value of -1 means no ancestor or no ID yet.
        Me.NNodes = NNodes * 2 - 1
        ReDim Times(NNodes * 2 - 2)
        ReDim Ancestors(NNodes * 2 - 2)
        ReDim GeneticIDs(NNodes * 2 - 2)

        'initialize gene values
        For i = 0 To NNodes * 2 - 2
            Ancestors(i) = -1
            GeneticIDs(i) = -1
        Next i

    End Sub

    ''' <summary>For each node in history, subjects Ancestral identity to a discrete step size mutational process.</summary>
    '''<param name="u">Mutation rate PER GAMMA.</param>
    Public Sub MutateSSM(ByVal u As Double)
        Dim Node0 As Integer
        Dim Ancestor0 As Integer
        Dim Time0, Time1 As Double
        Dim deltaTime As Double
        Dim lambda As Double
        Dim NMutations As Integer
        Dim i As Integer
        Dim NMutationsOnBranch As Integer
        Dim GeneticID As Integer

        GeneticIDs(NNodes - 1) = 1000   'make sure

        'hi to low nodes (going up the tree) so
        'GeneticIDs of parents have been computed prior
        For Node0 = NNodes - 2 To 0 Step -1
            Ancestor0 = Ancestors(Node0)
            Time0 = Times(Ancestor0)
            Time1 = Times(Node0)
            'gamma rate
            deltaTime = Time0 - Time1
            lambda = deltaTime * u
            NMutations = RandomNumbers.RandomNumberPoisson(lambda)
            NMutationsOnBranch = 0
            ' Each of the Poisson-drawn mutations is one step up or down with equal chance, and
            ' only their net sum is added to the parent. For example, +1, +1, -1 gives the
            ' parent's ID + 1.
            For i = 1 To NMutations
                'random direction
                If RandomNumbers.RandomDouble() > 0.5 Then
                    NMutationsOnBranch += 1
                Else
                    NMutationsOnBranch -= 1
                End If
            Next i
            GeneticID = GeneticIDs(Ancestor0) + NMutationsOnBranch
            GeneticIDs(Node0) = GeneticID
        Next Node0

    End Sub

    '''<summary>For each node in history, subjects Ancestral identitiy to an infinite alleles mutational process.</summary>
    Public Sub MutateIAM(ByVal u As Double)
        Dim Node0 As Integer
        Dim Ancestor0 As Integer
        Dim Time0, Time1 As Double
        Dim deltaTime As Double
        Dim GeneticID As Integer
        Dim alleles As Integer = 0

        GeneticIDs(NNodes - 1) = 0 '**arbitrarily define root as 0 so consistency with MigSym

        'hi to low nodes (going up the tree) so
        'GeneticIDs of parents have been computed prior
        For Node0 = NNodes - 2 To 0 Step -1
            Ancestor0 = Ancestors(Node0)
            Time0 = Times(Ancestor0)
            Time1 = Times(Node0)
            'gamma rate
            deltaTime = Time0 - Time1
            ' The branch keeps its parent's allele only when the Poisson draw for u times the
            ' branch length is zero. Nodes are visited from high to low index so the parent's ID
            ' is already set.
            If RandomNumbers.PoissonZero(u * deltaTime) Then
                GeneticID = GeneticIDs(Ancestor0)
            Else
                'mutate
                alleles += 1
                ' Each mutation gets a fresh ID that is never reused. The first one is 1, while
                ' the root is 0, so IDs stay below NNodes.
                GeneticID = alleles
            End If
            GeneticIDs(Node0) = GeneticID

        Next Node0

    End Sub

    ''' <summary>For each node in history, subjects Ancestral identity to a discrete step size mutational process.</summary>
    ''' <param name="CountGene">This is a vector of current length (i.e., number of nodes) which determines which tips will be considered when the number of alleles is compared to k.</param>
    Public Sub MutateK_IAM(ByVal k As Integer, Optional ByRef CountGene() As Boolean = Nothing)
        Dim alleles As Integer
        Dim r As Double, Node0 As Integer, Ancestor0 As Integer, dt As Double, Time0 As Double
        Dim Mutated() As Boolean
        Dim NAlleles As Integer
        Dim NReps As Integer
        Dim K0 As Integer
        Dim Tj As Double
        Dim u(NNodes) As Double
        Dim p As Double
        Dim L As Double
        Dim N As Integer
        Mutated = New Boolean(NNodes) {}
        Dim NTips As Integer = (Me.NNodes + 1) / 2

        'assumes T(j) is a measure of intensity of mutations
        'convert to p(j), where sum over i of p(j) = 1.00
        K0 = k - 1
        ' Each branch is weighted by its length, and the weights are later divided by the total.
        ' Lengths 1, 1 and 2 give weights 0.25, 0.25 and 0.5. The root has no branch, so its
        ' weight stays zero.
        For Node0 = 0 To NNodes - 2
            Tj = Times(Node0)
            Ancestor0 = Ancestors(Node0)
            Time0 = Times(Ancestor0)
            dt = Time0 - Tj
            ' A zero-length branch raises instead of receiving weight zero.
            If dt = 0 Then Err.Raise(9999, , "Tree has branch length of zero.")
            L += dt
            u(Node0) = dt
        Next Node0

        p = 0
        For Node0 = 0 To NNodes - 2
            u(Node0) = u(Node0) / L
            p += u(Node0)
        Next Node0

        ' The normalised weights must sum to 1 within 1e-6.
        If Math.Abs(p - 1) > 0.000001 Then Err.Raise(9999)

        'initialize GeneticIDs to nonexistant values
        For Node0 = 0 To NNodes - 1
            GeneticIDs(Node0) = -1
        Next Node0

        Do
            ' The first round places k - 1 mutations, because the root's allele already counts as
            ' one.
            For NReps = 1 To K0
PickNode:
                r = RandomNumbers.RandomDouble()
                L = 0
                ' The cumulative weight is scanned from the highest node down, and the first node
                ' where it passes r is chosen.
                For Node0 = NNodes - 1 To 0 Step -1
                    'note: need to set Mutated to false after simulation reset
                    L += u(Node0)
                    If L > r Then
                        ' A branch that already carries a mutation forces a new draw, so each
                        ' branch holds at most one.
                        If Mutated(Node0) Then 'gene was previously mutated
                            GoTo PickNode
                        Else
                            alleles += 1
                            GeneticIDs(Node0) = alleles
                            Mutated(Node0) = True
                            GoTo AccountedFor 'Goto #1
                        End If  'end If #1 Mutated...
                    End If
                Next Node0

                'throw exception if can't find layer that transition
                'probability vector
                Err.Raise(9999, , "Can't decide  where to place mutation.")
AccountedFor:
            Next NReps

            'count number of alleles
            GeneticIDs(NNodes - 1) = 0 '**arbitrarily define root as 0 so consistency with MigSym
            NAlleles = 0
            ' IDs are rebuilt downward from the root. Unmutated branches copy their parent, and
            ' mutated ones are numbered 1, 2, ... in descending node order. This overwrites the
            ' IDs set while placing mutations.
            For Node0 = NNodes - 2 To 0 Step -1
                If Not Mutated(Node0) Then
                    'genes were not mutated--take on id of ancestor
                    GeneticIDs(Node0) = GeneticIDs(Ancestors(Node0))
                Else
                    NAlleles += 1
                    GeneticIDs(Node0) = NAlleles

                End If
            Next Node0

            N = NAllelesAtTreeTips(CountGene)
            ' Mutated carries over between rounds, so earlier mutations stay and only the
            ' shortfall k - N is added.
            If N < k Then
                K0 = k - N
            Else
                Exit Do
            End If
        Loop

        N = NAllelesAtTreeTips(CountGene)
        ' Finishing with more than k alleles at the counted tips raises.
        If N <> k Then Err.Raise(9999)

    End Sub

    '''<summary>For each node in history, subjects Ancestral identitiy to a discrete step size mutational process.</summary>
    '''<remark>Warning: this module hasn't been modified to accomodate the newer 'CountGene' feature from MutateK_IAM because, as of now (Oct 3, 2005), it was not being used.</remark>
    Public Sub MutateK_SSM(ByVal k As Integer, Optional ByVal CountGene As Object = Nothing)
        Dim Node0 As Integer
        Dim Ancestor0 As Integer
        Dim Time0 As Double
        Dim NMutations() As Integer
        Dim r As Double
        Dim Tj As Double
        Dim NReps As Integer
        Dim K0 As Integer
        Dim Lx As Integer
        Dim dt As Double
        Dim N As Integer
        Dim sims As Integer

        Err.Raise(9999, , "this module hasn't been modified to accomodate 'CountGene'")

        Dim u(NNodes) As Double
        Dim p As Double
        Dim L As Double
        NMutations = New Integer(NNodes) {}

        'convert to p(j), where sum over i of p(j) = 1.00
        K0 = k - 1
        For Node0 = 1 To NNodes - 1
            Tj = Times(Node0)
            Ancestor0 = Ancestors(Node0)
            Time0 = Times(Ancestor0)
            dt = Time0 - Tj
            L += dt
            u(Node0) = dt
            If u(Node0) < 0 Then Err.Raise(9999)
        Next Node0

        p = 0
        For Node0 = 1 To NNodes - 1
            u(Node0) = u(Node0) / L
            p += u(Node0)
        Next Node0

        If Math.Abs(p - 1) > 0.0000001 Then Err.Raise(9999)

        'initialize GeneticIDs to nonexistant values
        For Node0 = 1 To NNodes
            GeneticIDs(Node0) = 0  'note: the 0th element is not used
        Next Node0
        GeneticIDs(NNodes) = 100

        Do
            Lx += K0
            For NReps = 1 To K0
                r = RandomNumbers.RandomDouble()
                L = 0
                For Node0 = NNodes - 1 To 1 Step -1
                    'note: need to set Mutated to False after simulation reset
                    L += u(Node0)
                    If L > r Then
                        'add one step in a random direction
                        If RandomNumbers.RandomDouble() < 0.5 Then
                            NMutations(Node0) += 1
                        Else
                            NMutations(Node0) -= 1
                        End If
                        GoTo AccountedFor 'Goto #1
                    End If  'if #1
                Next Node0

                'throw exception if can't find layer that transition
                'probability vector
                ''It is possible to randomly select 1.
                Err.Raise(9999, , "Can't decide  where to place mutation.")
AccountedFor:
            Next NReps

            'determine total number of alleles
            For Node0 = NNodes - 1 To 1 Step -1
                Ancestor0 = Ancestors(Node0)
                GeneticIDs(Node0) = GeneticIDs(Ancestor0) + NMutations(Node0)
            Next Node0
            N = NAllelesAtTreeTips(CountGene)
            If N < k Then
                K0 = k - N
            Else
                Exit Do
            End If
        Loop
        sims += 1
        MsgBox(Lx & " mutations in " & sims & " calls ")
        MsgBox(1 / (Times(NNodes) / Lx))
        Lx = 0

    End Sub

    'Renumbers tree tips
    ''' <summary>Renumbers tree tips (such that tree tip order corresponds to the order in the alignment)</summary>
    Public Function RenumberTreeTips() As Integer
        Dim i As Integer, j As Integer
        Dim NAlleles As Integer
        Dim MaxID As Integer = ArrayProcedures.MaxArray(GeneticIDs)
        Dim NAllelesAlreadyCounted(MaxID) As Integer
        Dim TipAlreadyCounted(MaxID) As Boolean

        ' Genetic IDs are relabelled 0, 1, 2, ... in order of first appearance by node index. For
        ' example, 5, 2, 5, 7 becomes 0, 1, 0, 2. The arrays are sized by the largest incoming ID,
        ' which must not be negative.
        For i = 0 To NNodes - 1
            j = GeneticIDs(i)
            If Not TipAlreadyCounted(j) Then
                TipAlreadyCounted(j) = True
                NAlleles += 1
                NAllelesAlreadyCounted(j) = NAlleles - 1
            End If
            GeneticIDs(i) = NAllelesAlreadyCounted(j)
        Next i

        'find max genetic id
        NAlleles = 0
        For i = 0 To Me.NTips() - 1
            If GeneticIDs(i) > NAlleles Then NAlleles = GeneticIDs(i)
        Next i

        'count genes
        NAlleles = NAlleles + 1
        Return NAlleles
    End Function


    Public Function NewCoalescentTree_Migration(ByVal MigHist As CMigrationHistory) As Boolean

        Dim NSamples As Integer = MigHist.NSamples
        Dim NGenesPerSample() As Integer = MigHist.NGenesPerSample
        Dim Ne() As Integer = MigHist.Ne
        Dim Ne0 As Integer = Ne(0)
        Dim M(,) As Double = MigHist.M


        Dim TotalNNodes As Integer = ArrayProcedures.Arrays_Sum(NGenesPerSample)    'get total initial number of tips
        Dim N(NSamples - 1) As Integer              'current number of nodes in each subpopulation
        Dim NodesToCoalesce(,) As Integer   'current available tips state at generation
        ReDim NodesToCoalesce(NSamples - 1, TotalNNodes - 1)
        ArrayProcedures.FillArray(NodesToCoalesce, -1)
        Dim NodeNumber As Integer = 0       'incremented by one as each node is created
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim j2 As Integer
        Dim ProbSum As Double

        'initialize arrays holding coalescence event information
        For j = 0 To NSamples - 1
            For k = 0 To NGenesPerSample(j) - 1
                NodesToCoalesce(j, k) = NodeNumber
                NodeNumber += 1
            Next k
            'copy over initial number of nodes in each population
            N(j) = NGenesPerSample(j)
        Next j

        'initialize the Time, Ancestors, GeneticID arrays
        Dim mmNNodes As Integer = TotalNNodes * 2 - 1
        Dim migrationRate As Double
        NNodes = mmNNodes
        ReDim Times(mmNNodes - 1)
        ReDim Ancestors(mmNNodes - 1)
        ReDim GeneticIDs(mmNNodes - 1)
        ArrayProcedures.FillArray(Ancestors, -1)
        ArrayProcedures.FillArray(GeneticIDs, -1)

        'convert to double for division below
        Dim Rt(NSamples - 1) As Double         'relative ratios of Ne's
        i = 0
        For j = 0 To NSamples - 1
            Rt(i) = Ne(j) / Ne(0) 'relative rate
            i += 1
        Next j

        Dim NCoalesce As Integer = TotalNNodes - 1  'number of coalescence events
        Dim Lamk, Lam, LamSum As Double        'total probability for coalescent events
        Dim WaitingTime As Double       'time to next coalescent event
        Dim RND As Double           'uniformly distributed (0,1) random number
        Dim RT0 As Double           'cumulative probability for an event
        Dim t0 As Double
        NodeNumber = NCoalesce

        ' NodeNumber starts at tips - 1 and rises by one at each coalescence. The run stops once
        ' the root, index mmNNodes - 1, has been made.
        Do

            'determine total rate LamSum
            LamSum = 0
            For j = 0 To NSamples - 1
                If N(j) > 1 Then
                    LamSum += N(j) * (N(j) - 1) / (2 * Rt(j))
                End If
            Next j

            For j = 0 To NSamples - 1
                For k = 0 To NSamples - 1
                    If j <> k Then
                        'M is in terms of the ancestral Ne
                        'rate of migration into population j due to population k
                        migrationRate = M(k, j)
                        'multiply by number and time
                        Lamk = N(j) * Rt(j) * migrationRate * Ne0 * 4 * 0.5
                        ' The migration rate is 2·Ne0·M(k,j)·N(j)·Rt(j). With N = 3, Rt = 1, M =
                        ' 0.001 and Ne0 = 500 it is 3. Coalescence in population j is C(N(j), 2) /
                        ' Rt(j), so N = 4 and Rt = 2 give 3.
                        LamSum += Lamk
                    End If
                Next k
            Next j

            'check that the event probabilities sum to one
            ProbSum = 0
            For j = 0 To NSamples - 1
                Lam = N(j) * (N(j) - 1) / (2 * Rt(j))
                Lam /= LamSum
                ProbSum += Lam
            Next j

            For j = 0 To NSamples - 1
                For k = 0 To NSamples - 1
                    If j <> k Then
                        migrationRate = M(k, j)
                        Lamk = N(j) * Rt(j) * migrationRate * Ne0 * 4 * 0.5 / LamSum
                        ProbSum += Lamk
                    End If
                Next k
            Next j
            If Math.Abs(ProbSum - 1) > 0.000001 Then Err.Raise(9999)
            'get Wait_ing time in generations
            RND = RandomNumbers.RandomDouble_NonZero()
            ' Exponential waiting time in coalescent units. Multiplying by 2·Ne0 converts it to
            ' generations.
            WaitingTime = -1 * Math.Log(1 - RND) / LamSum

            'change the current time
            t0 += WaitingTime * 2 * Ne0
            'integral of piecewise exponential

            'find time for nodes to coalesce in
            RND = RandomNumbers.RandomDouble()
            ' The event is chosen by cumulative share of LamSum, in the same order the rates were
            ' summed: all coalescences first, then migrations.
            RT0 = 0
            For j = 0 To NSamples - 1
                If N(j) > 1 Then
                    Lam = N(j) * (N(j) - 1) / 2  'Probability of 3 or more tips choosing the same ancestors is negligible.
                    'Therefore, subsequent random choices are independent.
                    Lam /= Rt(j)
                    Lam /= LamSum
                    RT0 += Lam
                    If RT0 > 1.0000000001 Then Err.Raise(9999)
                    If RT0 > RND Then
                        NodeNumber += 1
                        CoalesceTwoNodes(j, N, NodesToCoalesce, t0, NodeNumber)
                        GoTo NextEvent
                    End If
                End If
            Next j

            'Lets see if no coalescence event occurs, if migration occurs.
            For j2 = 0 To NSamples - 1
                ' Going backward in time, a migration moves one lineage from j2 to k, using rate
                ' M(k, j2).
                For k = 0 To NSamples - 1
                    If j2 <> k Then
                        migrationRate = M(k, j2)
                        Lamk = migrationRate * N(j2) * Rt(j2) * Ne0 * 4 * 0.5 / LamSum
                        RT0 += Lamk
                        If RT0 > 1.00000001 Then Err.Raise(9999)
                        If RT0 > RND Then
                            MigrateNode(j2, k, N, NodesToCoalesce)
                            GoTo NextEvent
                        End If

                    End If
                Next k
            Next j2

            Err.Raise(9999, , "No event was selected.")
NextEvent:

        Loop While NodeNumber <> mmNNodes - 1
        Return True

    End Function

    Public Function NewCoalescentTree_Isolation(ByVal IsoHist As CIsolationHistory) As Boolean
        Dim NSamples As Integer = IsoHist.NSamples
        Dim Ne As Integer = IsoHist.Ne
        Dim mmNPops As Integer = IsoHist.NPopsTotal
        Dim TotalNNodes As Integer = ArrayProcedures.Arrays_Sum(IsoHist.SampleSizes)

        Dim NNodes As Integer = TotalNNodes * 2 - 1

        'dimension array
        'this affects the coalescent process because it determines at what
        'time each gene coalesces

        'current available tip state at generation
        Dim NodesToCoalesce(,) As Integer
        ReDim NodesToCoalesce(mmNPops - 1, TotalNNodes - 1)

        ArrayProcedures.FillArray(NodesToCoalesce, -1)

        Dim NodeNumber As Integer = 0   'incremented by 1 as each node is created
        Dim NCoalesce As Integer = TotalNNodes - 1  'number of coalescence events
        'during a generation

        'current number of nodes, i.e. free balls, at this generation in population i
        Dim N(mmNPops - 1) As Integer
        Dim RND As Double   'random number
        Dim RT0 As Double
        Dim i As Integer, j As Integer
        'initialize number of nodes in the system
        For i = 0 To NSamples - 1
            N(i) = IsoHist.SampleSizes(i)
            'initialize array holding coalescence event information
            For j = 0 To N(i) - 1
                NodesToCoalesce(i, j) = NodeNumber
                NodeNumber += 1
            Next j
        Next i
        'prepare the tree arrays to accept node time, ancestry and genetic info.

        PrepareTreeArrays(IsoHist.NSamples, IsoHist.SampleSizes)

        'loop over generations
        'Simulate from the most recent generation until the 2nd to last coalescent event

        NodeNumber = NCoalesce
        Dim t0 As Double
        Dim Lam As Double, waitingtime As Double
        Dim CurrentPeriod As Integer
        Dim MostRecentAncestralPop As CIsolationHistory.AncestralPopulation
        Dim ThereAreMoreThanOneAlleleInPops As Boolean
        Dim LamSum1 As Double

        Do

            'Triage analysis
            'check and see if there are more than two trees in any one of the populations
            LamSum1 = 0
            For j = 0 To mmNPops - 1
                If N(j) > 1 Then
                    LamSum1 += (N(j) * (N(j) - 1) / 2)
                End If
            Next
            ' LamSum1 is not scaled by population size, since a single Ne sets the time scale
            ' here.
            If LamSum1 > 0 Then
                'Get Time for next coalescence event
                RND = RandomNumbers.RandomDouble_NonZero()
                'if random number represents probability of coalescence after delta t in populations with more than 1 allele
                waitingtime = -1 * Math.Log(1 - RND) / LamSum1

            Else
                ' When no population holds two or more lineages, no coalescence can happen, so
                ' time jumps straight to the next merge.
                GoTo NewTimePeriod    'there's only on allele per pop, so skip to population combination
            End If

            t0 += waitingtime * 2 * Ne
            'change the current time

            'is the next coalescence event in a new time period?
            If CurrentTimePeriod(IsoHist.TimePeriods, t0) > CurrentPeriod Then
' A draw that lands in a later period is discarded. Time moves to that period's start and the
' ancestral populations are formed. Because the waiting time is memoryless, the next pass can
' redraw from there.
NewTimePeriod:
                CurrentPeriod += 1
                t0 = IsoHist.TimePeriods(CurrentPeriod)
                For Each MostRecentAncestralPop In IsoHist.AncestralPopulations
                    If MostRecentAncestralPop.TimePeriod = CurrentPeriod Then
                        CombinePops(MostRecentAncestralPop, N, NodesToCoalesce)
                    End If
                Next
            Else   'look for the next coalescence event
                'get Random Number to select a coalescence event
                RND = RandomNumbers.RandomDouble()
                RT0 = 0
                'For every population, search for the combination of nodes to coalesce
                For j = 0 To mmNPops - 1
                    ThereAreMoreThanOneAlleleInPops = N(j) > 1
                    If ThereAreMoreThanOneAlleleInPops Then
                        Lam = N(j) * (N(j) - 1) / 2
                        Lam /= LamSum1
                        RT0 = RT0 + Lam
                        'Now we have to destinguish between a coalescence event ... is this at most 1 other allele sharing an ancestor with the other allele(s) in the population
                        'and a migration event
                        If RT0 > 1.0000000001 Then Err.Raise(9999)
                        If RT0 > RND Then
                            NodeNumber += 1
                            'the current selected coalescence event is executed, if the corresponding random event number has been reached; if this is true whenever CurrentNumberOfNodes reaches 2, the subroutine had executed
                            CoalesceTwoNodes(j, N, NodesToCoalesce, t0, NodeNumber)
                            GoTo NextOne
                        End If
                    End If
                Next j
            End If

NextOne:
        Loop Until NodeNumber = NNodes - 1
        Return True

    End Function

    Private Function CurrentTimePeriod(ByRef TimePeriods() As Integer, ByVal Gen As Double) As Integer
        Dim i As Integer
        Dim NTimePeriods As Integer = TimePeriods.Length
        ' TimePeriods must be ascending. The result is the last boundary at or below Gen, and a
        ' Gen below the first boundary raises.
        For i = NTimePeriods - 1 To 0 Step -1
            If Gen >= TimePeriods(i) Then
                CurrentTimePeriod = i
                Exit Function
            End If
        Next
        Err.Raise(9999, , "Can't decide which timeperiod generation " & Gen & " is in.")
    End Function

    Public Sub CoalesceTwoNodes(ByRef pop As Integer, ByRef N() As Integer, ByRef NodesToCoalesce(,) As Integer, ByVal Gen As Double, ByVal NewNodeNumber As Integer)
        Dim node1, node2, nodeMed, NodeToCoalesce2 As Integer
        Dim NCombine As Integer

        If N(pop) < 2 Then
            Err.Raise(9999, , "Program is trying to coalesce two nodes, but only one if available.")
        End If

        'select first node
        node1 = RandomNumbers.RandomInteger(0, N(pop) - 1)
        ' The first lineage is swapped into slot 0 so the second can be drawn from slots 1..N-1
        ' and is always a different lineage. For example, with N = 4, slot 2 moves to slot 0 and
        ' the second comes from slots 1 to 3.
        node2 = NodesToCoalesce(pop, node1)

        'move node
        nodeMed = NodesToCoalesce(pop, 0)
        NodesToCoalesce(pop, 0) = node2     'current available gene pool N(t)
        NodesToCoalesce(pop, node1) = nodeMed

        'randomly select a second node
        NCombine = RandomNumbers.RandomInteger(1, N(pop) - 1)
        NodeToCoalesce2 = NodesToCoalesce(pop, NCombine)
        Times(NewNodeNumber) = Gen

        'create new element in appropriate vectors
        If Ancestors(node2) <> -1 Then Err.Raise(9999)
        ' If either lineage already has a parent, this raises.
        If Ancestors(NodeToCoalesce2) <> -1 Then Err.Raise(9999)
        Ancestors(node2) = NewNodeNumber       'create parent nodes (1 node/gene so, it's like 1 gene/event)
        Ancestors(NodeToCoalesce2) = NewNodeNumber

        'select new node names
        'coalescent nodes also have genetic ids and
        'are equivalent to nodes in the HistoryGeneration vector
        '1) place the new parent node in the position node 1's position
        NodesToCoalesce(pop, 0) = NewNodeNumber
        '2) move all subsequent non-recolored nodes to the left
        'select new name for next node to coalesce from 2
        NodesToCoalesce(pop, NCombine) = NodesToCoalesce(pop, N(pop) - 1)
        ' The parent takes slot 0 and the last lineage fills the second one's slot, so live
        ' entries stay packed in 0..N-2.
        NodesToCoalesce(pop, N(pop) - 1) = -1 'new last unrecolored node

        N(pop) -= 1 'deduct by one
    End Sub

    ''' <summary>Transfers from one population state to the next based on the relative fecundities in sites.</summary>
    Public Sub MigrateNode(ByRef SourcePop As Integer, ByRef DestinationPop As Integer, ByRef N() As Integer, ByRef NodesToCoalesce(,) As Integer)
        Dim SourcePopNodeIndex As Integer = RandomNumbers.RandomInteger(0, N(SourcePop) - 1)  'index of TempHistory (N(t) <= current 'balls Dimensioned ball ( possible Nodes in tree).
        Dim NodeNumber As Integer = NodesToCoalesce(SourcePop, SourcePopNodeIndex) 'select node to move
        ' The chosen lineage is removed by moving the last live entry into its slot, which keeps
        ' the source row packed.
        NodesToCoalesce(SourcePop, SourcePopNodeIndex) = NodesToCoalesce(SourcePop, N(SourcePop) - 1)   'move last node to node chosen
        'to move
        NodesToCoalesce(SourcePop, N(SourcePop) - 1) = -1      'set index of last node to non-existant value
        ' The lineage is appended at index N(DestinationPop). A row is TotalNNodes wide, which
        ' holds every lineage.
        NodesToCoalesce(DestinationPop, N(DestinationPop)) = NodeNumber    'add node to destination population to historynodes
        'vector...at the N'th (see global variable section) position
        N(SourcePop) -= 1
        N(DestinationPop) += 1
    End Sub


    ''' <summary>Combines one combined population into one which corresponds to an isolation event.</summary>
    Public Sub CombinePops(ByVal AncestralPop As CIsolationHistory.AncestralPopulation, ByRef N() As Integer, ByRef Nodes(,) As Integer)
        Dim AncestorIndex As Integer = AncestralPop.PopIndex
        Dim ChildPop As Integer
        Dim Node As Integer
        Dim i As Integer
        Dim NextNode As Integer
        For Each ChildPop In AncestralPop.DescendantPopulations
            For i = 0 To N(ChildPop) - 1
                Node = Nodes(ChildPop, i)
                Nodes(ChildPop, i) = -1
                ' Writing starts at slot 0 of the ancestral row, so that row must be empty when
                ' its period begins.
                Nodes(AncestorIndex, NextNode) = Node
                NextNode += 1
            Next i
            N(AncestorIndex) += N(ChildPop)
            N(ChildPop) = 0
        Next
    End Sub

End Class
