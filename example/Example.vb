Imports WindowsApplication1

Module Example
    Sub Main(ByVal args() As String)
        ' The first command-line argument names the XML file; with no arguments, rice.xml is used.
        Dim path As String = If(args.Length > 0, args(0), "rice.xml")
        Dim ds As New DataRiceMarketDataSet()
        ds.DRice.AddDRiceRow("R1", "Jasmine", "kg")
        ds.DRice.AddDRiceRow("R2", "Basmati", "bag")
        ds.DRice.AddDRiceRow("R3", "Sticky", "kg")
        ' FindByid searches by the id key. R2 was added just above, so found is not Nothing here.
        Dim found = ds.DRice.FindByid("R2")
        Console.WriteLine("Found " & found.id & ": " & found.name & " per " & found.unit)

        ds.WriteXml(path)
        Dim loaded As New DataRiceMarketDataSet()
        ' Reading into a new, empty set means the loop prints only the rows that came back through
        ' the XML file.
        loaded.ReadXml(path)
        Console.WriteLine("Read back from " & path & ":")
        For Each row As DataRiceMarketDataSet.DRiceRow In loaded.DRice
            Console.WriteLine(row.id & ": " & row.name & " per " & row.unit)
        Next
    End Sub
End Module
