' Does the host program's part: reads a run file (JSON in the shape of CalculationContext),
' hands it to the plug-in through ICalculator and prints the ResultContext.
Module Program
    Sub Main(ByVal args As String())
        Dim context = JsonConvert.DeserializeObject(Of CalculationLib.CalculationContext)(IO.File.ReadAllText(args(0)))
        ' The host hands each curve on as Double(); Newtonsoft reads a JSON list as a JArray.
        For Each values In {context.SourceMeasuredValues, context.ProcessedMeasuredValues, context.FilteredMeasuredValues}
            For Each item In values.ReagentValues.Values.SelectMany(Function(repeats) repeats).Concat(values.Samples)
                For Each channel In item.Points.Values.SelectMany(Function(point) point.Channels.Values)
                    Dim curve = TryCast(channel.Values.GetValueOrDefault("FluorescenceValues"), Linq.JArray)
                    If curve IsNot Nothing Then channel.Values("FluorescenceValues") = curve.ToObject(Of Double())()
                Next
            Next
        Next
        Dim calculator As CalculationLib.ICalculator = New Global.Calculator.Calculator()
        Dim result = calculator.Calculate(context)
        Console.WriteLine(JsonConvert.SerializeObject(result, Formatting.Indented, New Converters.StringEnumConverter()))
    End Sub
End Module
