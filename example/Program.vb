' Does the host's part: reads the run file named on the command line, hands it to the plug-in as
' the host does and prints the graded result.
Module Program
    Sub Main(args As String())
        ' A FluorescenceValues array carries its "$type", so that it is read as Double().
        Dim settings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto}
        Dim context = JsonConvert.DeserializeObject(Of CalculationContext)(IO.File.ReadAllText(args(0)), settings)
        Dim plugin As ICalculator = New Calculator.Calculator()
        Console.WriteLine(JsonConvert.SerializeObject(plugin.Calculate(context), Formatting.Indented))
    End Sub
End Module
