' Does the host program's part: reads a run file (JSON in the shape of CalculationContext),
' hands it to the plug-in through ICalculator and prints the ResultContext.
Module Program
    Sub Main(ByVal args As String())
        Dim context = JsonConvert.DeserializeObject(Of CalculationLib.CalculationContext)(IO.File.ReadAllText(args(0)))
        Dim calculator As CalculationLib.ICalculator = New Global.Calculator.Calculator()
        Dim result = calculator.Calculate(context)
        Console.WriteLine(JsonConvert.SerializeObject(result, Formatting.Indented, New Converters.StringEnumConverter()))
    End Sub
End Module
