''' <summary>
''' The measuring application's settings object as it hands it in to the AutoCell status queries
''' (late bound): only the members they read. Its exchange files are named by the words of
''' AutoCellSettings.Words: 0 the status request, 1 the open part program, 4 the CMM error and 5 the
''' status answer.
''' </summary>
Public Class AutoCellSettings

    Public Shared ReadOnly Words As New List(Of String) From {"Status request", "Part program open", "Status query", "CMM action", "CMM error", "Status answer"}

    Public FolderAlleUserSettings As String
    Public SupervisorSettings As New Supervisor

    Public Sub New(ByVal Folder As String, ByVal Robot As String)
        FolderAlleUserSettings = Folder
        SupervisorSettings.SchemaViaExchangeFiles.Robot = Robot
    End Sub

    Public Class Supervisor
        Public SchemaViaExchangeFiles As New ExchangeFiles
        Public AutomaticCell As New Cell
        Public CurStatus As New Status
        Public Monitoring As New Monitors
    End Class

    Public Class ExchangeFiles
        Public Robot As String
        Public ParametersCounterInput As Integer = 3
        Public ParametersInput As Parameter() = {New Parameter(0, "StatusRequest.ini"), New Parameter(1, "PartProgramOpen.txt"), New Parameter(4, "CMMError.ini")}
        Public ParametersCounterOutput As Integer = 1
        Public ParametersOutput As Parameter() = {New Parameter(5, "StatusAnswer.ini")}
    End Class

    Public Class Parameter
        Public ParameterIndex As Integer
        Public ParameterValue As String
        Public Sub New(ByVal Index As Integer, ByVal Value As String)
            ParameterIndex = Index
            ParameterValue = Value
        End Sub
    End Class

    Public Class Cell
        Public Activated As Boolean = True
    End Class

    Public Class Status
        Public CMMHand, CMMAuto, CMMMotorsOn, IsonHomePosition, IsPartProgramOpen, CMMReady, Probes, Chucks As New StatusValue
    End Class

    Public Class StatusValue
        Public Value As Boolean
    End Class

    Public Class Monitors
        Public PROBEs, CHUCKs As New Watch
    End Class

    Public Class Watch
        Public Monitor As Boolean
    End Class

End Class
