''' <summary>
''' Example of the welsaRio library: runs a query saved in K-Queries.TXT on its data source
''' (K-Sources.TXT), writes the rows to a JFL and prints the count.
''' welsaRioExample.exe "query name" [result.JFL] [PARAM:VALUE ...]
''' </summary>
Module welsaRioExample
    Function Main(sArgs As String()) As Integer
        If sArgs.Length < 1 Then
            Console.WriteLine("usage: welsaRioExample.exe ""query name"" [result.JFL] [PARAM:VALUE ...]")
            Return 1
        End If
        Dim sJFL As String = GetTempFolder() & "\ExampleQuery.JFL"
        Dim lstParams As New List(Of String)
        Dim iCount As Integer
        If sArgs.Length > 1 Then sJFL = sArgs(1)
        For i As Integer = 2 To sArgs.Length - 1
            lstParams.Add(sArgs(i))
        Next
        iCount = New welsaRio.DesktopExternalDataSource().PerformQuery(sArgs(0), lstParams, sJFL)
        Console.WriteLine(sArgs(0) & ": " & iCount & " rows in " & sJFL)
        If iCount < 0 Then Return 2
        Return 0
    End Function
End Module
