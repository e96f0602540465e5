' Reads a GENEPOP file (the path given as the argument, or one chosen in the Open dialog) and
' prints the library's main reports for it.
Module Program
    <STAThread>
    Sub Main(args As String())
        Dim data As New prisanix.CGenotypesInSamples
        Dim path As String = If(args.Length > 0, args(0), "")
        If Not data.ReadGENEPOPFile(path) Then
            Console.WriteLine("The file could not be read.")
            Environment.Exit(1)
        End If
        Console.WriteLine("Genotypes" & vbCrLf & data.GenotypesToString() & vbCrLf)
        Console.WriteLine("Allele frequencies" & vbCrLf & data.AlleleFrequenciesToString() & vbCrLf)
        Console.WriteLine("Expected heterozygosity" & vbCrLf & data.HexpToString() & vbCrLf)
        Console.WriteLine("Pairwise theta (Weir & Cockerham)" & vbCrLf & data.ThetaWCPairwiseToString() & vbCrLf)
        Console.WriteLine(data.HWTestResultsToString(1000))
    End Sub
End Module
