' Stand-in for the host program's library CalculationLib, which can't be had here. It holds only
' the types and members that the plug-in uses, as plain data, so that the plug-in builds and a
' host (the example, the tests) can hand it a run and read the result.

Public Interface ICalculator
    Function Calculate(context As CalculationContext) As ResultContext
End Interface

Public Class CalculationContext
    Public SerieValues As New Dictionary(Of String, Object)
    Public SourceMeasuredValues As New MeasuredValues
    Public ProcessedMeasuredValues As New MeasuredValues
    Public FilteredMeasuredValues As New MeasuredValues
    ''' <summary>Mix name -> colour -> channel info.</summary>
    Public ChannelsInfo As New Dictionary(Of String, Dictionary(Of String, ChannelInfo))
End Class

Public Class MeasuredValues
    Public ReagentValues As New Dictionary(Of String, List(Of Measurement))
    Public Samples As New List(Of SampleMeasurement)
End Class

Public Class Measurement
    ''' <summary>Mix name -> point.</summary>
    Public Points As New Dictionary(Of String, MeasurementPoint)
End Class

Public Class SampleMeasurement
    Inherits Measurement
    Public Age As Double
    Public Sex As E_Sex
    Public Biomaterial As String
End Class

Public Class MeasurementPoint
    ''' <summary>Colour -> channel.</summary>
    Public Channels As New Dictionary(Of String, MeasurementChannel)
End Class

Public Class MeasurementChannel
    ''' <summary>"Ct", "FluorescenceValues" and "Threashold".</summary>
    Public Values As New Dictionary(Of String, Object)
End Class

Public Class ChannelInfo
    Public Name As String
    Public IsVko As Boolean
    Public TestDetecting As String
    Public ChannelBinding1 As String
    Public ChannelBinding2 As String
End Class

Public Enum E_Sex
    NotDetermined
End Enum

Public Enum E_RunStatus
    Ok
    Error_NoData
End Enum

Public Class ResultContext
    Public RunStatus As E_RunStatus
    Public ErrorMessage1 As String
    Public ErrorMessage2 As String
    Public ReagentResults As New Dictionary(Of String, List(Of EndResult))
    Public SamplesResults As New List(Of EndResult)
End Class

Public Class EndResult
    Public TestResults As New Dictionary(Of String, TestResult)
    Public AdditionalMixResults As New Dictionary(Of String, AdditionalResultForMix)
End Class

Public Class AdditionalResultForMix
    Public ChannelResults As New Dictionary(Of String, AdditionalResultForChannel)
End Class

Public Class AdditionalResultForChannel
    Public Results As New Dictionary(Of String, Object)
End Class

Public Class TestResult
    Public IsError As Boolean
    Public ErrorMessage1 As String
    Public ErrorMessage2 As String
End Class

Public Class EnumTestResult
    Inherits TestResult
    Public Result As String
End Class
