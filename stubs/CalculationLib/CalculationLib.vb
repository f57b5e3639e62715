' Stand-in for CalculationLib, the contract library of the host program (a real-time PCR
' analyser's software) that loads the calculation plug-in. The real library can't be had here.
' It holds only the members that Calculator.vb uses. Every collection starts empty, so a host
' fills only what it has.

Public Interface ICalculator
    Function Calculate(ByVal context As CalculationContext) As ResultContext
End Interface

Public Enum E_RunStatus
    Ok
    NoDataError
End Enum

Public Enum E_Sex
    NotDetermined
    Male
    Female
End Enum

Public Class ChannelInfo
    Public Property Name As String
    Public Property IsVko As Boolean
    Public Property TestDetecting As String
End Class

''' <summary>
''' A channel's measured values by name: "Ct" and "Threashold" as Double, "FluorescenceValues"
''' as Double(). A Ct of PositiveInfinity means no Ct.
''' </summary>
Public Class Channel
    Public Property Values As New Dictionary(Of String, Object)
End Class

Public Class Point
    Public Property Channels As New Dictionary(Of String, Channel)
End Class

''' <summary>
''' One repeat of a control, or one sample: its points by mix name.
''' </summary>
Public Class Repeat
    Public Property Points As New Dictionary(Of String, Point)
End Class

Public Class Sample
    Inherits Repeat
    Public Property Age As Double
    Public Property Sex As E_Sex
    Public Property Biomaterial As String
End Class

Public Class MeasuredValues
    ''' <summary>
    ''' Control name (Kminus, Kplus, Bminus, Bplus) to its repeats.
    ''' </summary>
    Public Property ReagentValues As New Dictionary(Of String, List(Of Repeat))
    Public Property Samples As New List(Of Sample)
End Class

Public Class CalculationContext
    ''' <summary>
    ''' The kit's settings, numbers and texts, by setting name.
    ''' </summary>
    Public Property SerieValues As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Mix name to channel name to the channel's description.
    ''' </summary>
    Public Property ChannelsInfo As New Dictionary(Of String, Dictionary(Of String, ChannelInfo))
    Public Property SourceMeasuredValues As New MeasuredValues
    Public Property ProcessedMeasuredValues As New MeasuredValues
    Public Property FilteredMeasuredValues As New MeasuredValues
End Class

Public Class TestResult
    Public Property IsError As Boolean
    Public Property ErrorMessage1 As String
    Public Property ErrorMessage2 As String
End Class

Public Class EnumTestResult
    Inherits TestResult
    Public Property Result As String
End Class

Public Class AdditionalResultForChannel
    Public Property Results As New Dictionary(Of String, Object)
End Class

Public Class AdditionalResultForMix
    Public Property ChannelResults As New Dictionary(Of String, AdditionalResultForChannel)
End Class

Public Class EndResult
    Public Property TestResults As New Dictionary(Of String, TestResult)
    Public Property AdditionalMixResults As New Dictionary(Of String, AdditionalResultForMix)
End Class

Public Class ResultContext
    Public Property RunStatus As E_RunStatus
    Public Property ErrorMessage1 As String
    Public Property ErrorMessage2 As String
    Public Property ReagentResults As New Dictionary(Of String, List(Of EndResult))
    Public Property SamplesResults As New List(Of EndResult)
End Class
