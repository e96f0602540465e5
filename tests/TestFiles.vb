Imports System.IO

''' <summary>Writes the small data files the tests read.</summary>
Friend Module TestFiles
    Function WriteTemp(ParamArray lines() As String) As String
        Dim p As String = Path.GetTempFileName()
        File.WriteAllLines(p, lines)
        Return p
    End Function

    ''' <summary>Two samples, locus names on one comma line, a named and an unnamed POP line,
    ''' unnamed individuals, 2- and 3-digit alleles and one missing genotype.</summary>
    Function TwoSampleGenepop() As String
        Return WriteTemp("Title line", "L1, L2 ,L3",
                         "Pop: North",
                         ", 0102 101103 0000",
                         ", 0202 103103 0101",
                         "ind3, 0101 101101 0102",
                         "POP",
                         "s1, 0303 105105 0202",
                         "s2, 0203 103105 0102")
    End Function
End Module
