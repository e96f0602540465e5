Imports prisanix
Imports Xunit

''' <summary>
''' Tests of a sample hierarchy read from file and of allele counts grouped by its taxa.
''' </summary>
Public Class HierarchyTests

    <Fact>
    Public Sub OpensAHierarchyAndCountsAllelesInItsTaxa()
        Dim a As New AlleleCountsInSamples
        Assert.True(a.OpenGENEPOPFile(TwoSampleGenepop()))
        Dim h As New Hierarchy
        ' The header names three levels. Each row gives a sample, its region and its country.
        Dim file = WriteTemp("Sample Region Country", "s1 Inland Norway", "North Coast Norway")
        Assert.True(h.OpenHierarchyFile(a.PopIDs, file))
        ' Opening the same file twice must leave the hierarchy unchanged.
        Assert.True(h.OpenHierarchyFile(a.PopIDs, file))
        Assert.Equal(3, h.NLevels)
        ' The top level prints first, and each level below is indented three more spaces.
        Assert.Equal("Norway" & vbCrLf & "   Coast" & vbCrLf & "      North" & vbCrLf & "   Inland" & vbCrLf & "      s1", h.HierarchyToString())
        Assert.Equal("   Coast" & vbCrLf & "      North" & vbCrLf, h.TaxonString(1, 1))
        ' The selection returns samples 0 and 1 in no fixed order, so the result is sorted before
        ' comparing.
        Dim chosen = h.SelectSamplesFromHierarchy(New Integer() {1, 2})
        Array.Sort(chosen)
        Assert.Equal(New Integer() {0, 1}, chosen)

        a.Hierarchy = h
        a.HierarchyPresent = True
        Dim na = a.NumberAllelesInTaxa()
        Assert.Equal(2, na(0, 0, 0))
        Assert.Equal(3, na(2, 0, 0))
        ' Closing clears both the hierarchy and the flag.
        a.CloseHierarchy()
        Assert.False(a.HierarchyPresent)
        Assert.Null(a.Hierarchy)
    End Sub
End Class
