' Base for service modules that share a section name, a logger and a configuration. Subclasses
' supply preparation and handler registration. Stage values rise in step order with gaps between
' them, so comparing two stages shows which one comes later.
Imports TuTLogger
Imports LicenseClient.Core

Friend MustInherit Class ServiceModule

    Private _dependencies As ServiceModule()
    Private _started As Boolean = False
    Private _stage As ModuleStage = ModuleStage.BeforeStart
    Protected _config As LicenseClientConfig
    Protected _logger As Logger
    Private _sectionName As String
    Private _stageChanged As StageChangedHandler

    Protected MustOverride Sub OnPrepare()
    Protected MustOverride Sub RegisterHandlers()

    Friend Sub New(sectionName As String, localLogger As Logger, config As LicenseClientConfig)
        _sectionName = sectionName
        _logger = localLogger
        _config = config
    End Sub

    Friend Enum ModuleStage As Integer
        BeforeStart = 0
        ConstructorFinished = 100
        Connected = 200
        Initialized = 300
        DependenciesComplete = 400
        StartComplete = 1000
        WaitForRoutine = 1500
        FirstRoutineComplete = 2000
    End Enum

    ''' <summary>
    ''' Reports that a module reached a stage, passing the module itself as sender.
    ''' </summary>
    Friend Delegate Sub StageChangedHandler(sender As ServiceModule, stage As ModuleStage)

End Class
