' Holds one genotype data set as per-locus allele counts and a locus-by-allele table of integer
' allele IDs, which derived classes fill through the protected fields. Locus names default to
' "Locus1", "Locus2" and so on when none were set. The length of the longest allele ID and the
' padded locus names are worked out on first read and kept in their fields, so the data should be
' in place before these properties are read.
Imports System.Math

Public MustInherit Class CGenotypeData

    'array structure of alleles: AlleleIDs(locus, allele#)
    Protected mID As String
    Protected mNLoci As Integer
    Protected mLocusIDs() As String
    Protected mLocusIDsPadded() As String
    ''' <summary>
    ''' Number of alleles at each locus; only the first mNAlleles(n) columns of row n in mAlleleIDs
    ''' are read.
    ''' </summary>
    Protected mNAlleles() As Integer
    Protected mMaxNAlleles As Integer
    Protected mAlleleIDs(,) As Integer
    ''' <summary>
    ''' Zero means not yet computed, so the getter scans the allele table on the next read.
    ''' </summary>
    Private mMaxL_AlleleIDs As Integer ' length of the longest allele name (in characters)


    ReadOnly Property NLoci() As Integer
        Get
            Return mNLoci
        End Get
    End Property

    ''' <summary>
    ''' Measures each allele ID as its decimal text, so 105 counts 3 characters and -7 counts 2.
    ''' After a nonzero result is stored, later reads return it without scanning.
    ''' </summary>
    ReadOnly Property MaxL_AlleleIDs() As Integer
        Get
            Dim n As Integer
            If mMaxL_AlleleIDs = 0 Then
                For n = 0 To mNLoci - 1
                    Dim a As Integer
                    For a = 0 To mNAlleles(n) - 1
                        If CStr(mAlleleIDs(n, a)).Length > mMaxL_AlleleIDs Then mMaxL_AlleleIDs = CStr(mAlleleIDs(n, a)).Length
                    Next a
                Next n
            End If
            Return mMaxL_AlleleIDs
        End Get
    End Property

    ''' <summary>
    ''' Default names are built only when no names were set and mNLoci is above zero. With zero loci
    ''' and no names this returns Nothing. The names are stored, so later reads return the same
    ''' array.
    ''' </summary>
    ReadOnly Property LocusIDs() As String()
        Get
            Dim i As Integer
            If mLocusIDs Is Nothing Then
                If mNLoci > 0 Then
                    ReDim mLocusIDs(mNLoci - 1)
                    For i = 0 To mNLoci - 1
                        mLocusIDs(i) = "Locus" & CStr(i + 1)
                    Next
                End If
            End If
            Return mLocusIDs
        End Get
    End Property


    Public Property ID() As String
        Get
            Return mID
        End Get
        Set(ByVal Value As String)
            mID = Value
        End Set
    End Property

    Public Property AlleleIDs() As Integer(,)
        Get
            Return mAlleleIDs
        End Get
        Set(ByVal Value As Integer(,))
            mAlleleIDs = Value
        End Set
    End Property

    ReadOnly Property MaxNAlleles() As Integer
        Get
            Return mMaxNAlleles
        End Get
    End Property

    ReadOnly Property NAlleles() As Integer()
        Get
            Return mNAlleles
        End Get
    End Property

    ''' <summary>
    ''' Built once from LocusIDs, with every name right-padded to the longest one; for example
    ''' "Locus9" and "Locus10" both become 7 characters.
    ''' </summary>
    ReadOnly Property LocusIDsPadded() As String()
        Get
            If (mLocusIDsPadded Is Nothing) Then
                ReDim mLocusIDsPadded(mNLoci - 1)
                Dim lMaxLen As Integer
                Dim i As Integer
                For i = 0 To mNLoci - 1
                    ' Reads through LocusIDs rather than the field, so the default names are
                    ' filled in first when none were set.
                    If Len(LocusIDs(i)) > lMaxLen Then lMaxLen = Len(LocusIDs(i))
                Next
                For i = 0 To mNLoci - 1
                    mLocusIDsPadded(i) = LocusIDs(i).PadRight(lMaxLen)
                Next
            End If
            Return mLocusIDsPadded
        End Get
    End Property

End Class
