' Stand-in for the maker's DataservAdministration library (not available): the configuration editors, as plain windows that show the configuration they are given.
Imports System.IO

Namespace Global.DataservAdministration

    Public Class AdministrationTable
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Tables", "Table.xml")
        End Sub

        ''' <summary>Fields the editor leaves out of its field lists.</summary>
        Public Property NonDisplayFields As New List(Of String)

        Public WriteOnly Property TableDataset As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

    Public Class AdministrationRecipe
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Recipes", "Recipe.xml")
        End Sub

        Public WriteOnly Property RecipeDataset As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

    Public Class AdministrationOutputMapping
        Inherits AdministrationDataForm

        ''' <param name="environmentDataset">The environment items the mappings may name (Nothing when not given).</param>
        Public Sub New(Optional environmentDataset As DataSet = Nothing)
            MyBase.New("Output Mappings", "OutputMapping.xml")
            Me.EnvironmentDataset = environmentDataset
        End Sub

        Public ReadOnly Property EnvironmentDataset As DataSet

        Public WriteOnly Property OutputMappingDataset As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

    Public Class AdministrationEnvironment
        Inherits AdministrationDataForm

        ''' <summary>Raised after Save has written Environment.xml to DataPath.</summary>
        Public Event Environment_Dataset_Accepted(sender As Object, dsEnvironment As DataSet, sDataPath As String)

        Private _data As DataSet

        Public Sub New()
            MyBase.New("Environment", "Environment.xml")
            AddSave(Sub() RaiseEvent Environment_Dataset_Accepted(Me, _data, DataPath))
        End Sub

        Public WriteOnly Property EnvironmentDataSet As DataSet
            Set(value As DataSet)
                _data = value
                ShowSavedData(value, "Environment.xml")
            End Set
        End Property
    End Class

    Public Class AdministrationCycle
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Cycles", "Cycle.xml")
        End Sub

        Public WriteOnly Property CycleDataset As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

    Public Class AdministrationCircuit
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Circuits", "Circuit.xml")
        End Sub

        Public WriteOnly Property CircuitDataset As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

    Public Class AdministrationIDLookups
        Inherits AdministrationDataForm

        ''' <summary>The engine's tags, shared by every lookup editor.</summary>
        Public Shared Property DataservTagList As Global.AlveZa.Components.Tags.TagList

        ''' <summary>
        ''' The PM (.opm) file of a model, by the engine's own model lookup; Nothing when the model
        ''' has no single entry or the lookup source cannot be reached.
        ''' </summary>
        Public Shared Function GetPMFilePathByModel(model As String) As String
            Return CStr(Global.AlveZa.modEngineCustomizations.GetOracleOpmPathByModel(model))
        End Function

        ''' <summary>The contents of a PM file.</summary>
        Public Shared Function GetPMFileBytesByPath(path As String) As Byte()
            Return File.ReadAllBytes(path)
        End Function

        ''' <summary>Raised after Save has written IdLookups.xml to DataPath.</summary>
        Public Event IDLookup_Dataset_Accepted(sender As Object, dsIDLookups As DataSet, sDataPath As String)

        Private _data As DataSet

        Public Sub New()
            MyBase.New("ID Lookups", "IdLookups.xml")
            AddSave(Sub() RaiseEvent IDLookup_Dataset_Accepted(Me, _data, DataPath))
        End Sub

        Public WriteOnly Property IDLookupDataset As DataSet
            Set(value As DataSet)
                _data = value
                ShowSavedData(value, "IdLookups.xml")
            End Set
        End Property
    End Class

    Public Class AdministrationScannerConfiguration
        Inherits AdministrationDataForm

        ''' <summary>Raised after Save has written ScannerConfig.xml to DataPath.</summary>
        Public Event Scanner_Dataset_Accepted(sender As Object, dsScanner As DataSet, sDataPath As String)

        Private _data As DataSet

        Public Sub New()
            MyBase.New("Scanner Configuration", "ScannerConfig.xml")
            AddSave(Sub() RaiseEvent Scanner_Dataset_Accepted(Me, _data, DataPath))
        End Sub

        Public WriteOnly Property ScannerDataset As DataSet
            Set(value As DataSet)
                _data = value
                ShowSavedData(value, "ScannerConfig.xml")
            End Set
        End Property
    End Class

    Public Class AdministrationGenericSerialDevice
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Generic Serial Devices", "GenericSerialDevices.xml")
        End Sub
    End Class

    Public Class AdministrationWatchdog
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Watchdog", "Watchdog.xml")
        End Sub
    End Class

    Public Class AdministrationTagRewrite
        Inherits AdministrationDataForm

        ''' <summary>Raised after Save has written TagRewrites.xml to DataPath.</summary>
        Public Event TagRewritesSaved(sender As Object, e As EventArgs)

        Public Sub New(dataPath As String)
            MyBase.New("Tag Rewrites", "TagRewrites.xml")
            Me.DataPath = dataPath
            AddSave(Sub() RaiseEvent TagRewritesSaved(Me, EventArgs.Empty))
        End Sub
    End Class

    Public Class AdministrationSisterSystem
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Sister Systems", "SisterSystem.xml")
        End Sub
    End Class

    Public Class AdministrationKeyComponent
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Key Components", "KeyComponent.xml")
        End Sub

        ''' <summary>The colour theme the caller's windows use; it colours this window's background.</summary>
        Public Property Theme As Object
            Get
                Return _theme
            End Get
            Set(value As Object)
                _theme = value
                If TypeOf value Is Color Then BackColor = DirectCast(value, Color)
            End Set
        End Property
        Private _theme As Object
    End Class

    Public Class AdministrationFlowmeter
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Flowmeters", "Flowmeter.xml")
        End Sub

        Public WriteOnly Property FlowMeterDataSet As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

    Public Class AdministrationTask
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Scheduled Tasks", "ScheduledTask.xml")
        End Sub

        Public WriteOnly Property TaskDataSet As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

    Public Class AdministrationPLC
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("PLCs", "PLC.XML")
        End Sub

        Public WriteOnly Property PLCDataset As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

    Public Class AdministrationTag
        Inherits AdministrationDataForm

        ''' <summary>Raised after Save has written TagGroup.XML and Tag.XML to DataPath.</summary>
        Public Event Taglist_Dataset_Accepted(sender As Object, dsTagGroup As DataSet, dsTaglist As DataSet, sDataPath As String)

        Private _groups As DataSet
        Private _tags As DataSet

        Public Sub New()
            MyBase.New("Tags", "Tag.XML")
            AddSave(Sub() RaiseEvent Taglist_Dataset_Accepted(Me, _groups, _tags, DataPath))
        End Sub

        Public WriteOnly Property TagGroupDataset As DataSet
            Set(value As DataSet)
                _groups = value
                ShowSavedData(value, "TagGroup.XML")
            End Set
        End Property

        Public WriteOnly Property TaglistDataset As DataSet
            Set(value As DataSet)
                _tags = value
                ShowSavedData(value, "Tag.XML")
            End Set
        End Property
    End Class

    Public Class AdministrationLeakPrompts
        Inherits AdministrationDataForm

        Public Sub New(dataPath As String)
            MyBase.New("Leak Prompts", "LeakPrompt.xml")
            Me.DataPath = dataPath
        End Sub
    End Class

    Public Class AdministrationAnalogCalibration
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Analog Calibrations")
        End Sub
    End Class

    Public Class AdministrationPeriodicBackups
        Inherits AdministrationDataForm

        Public Sub New(dataPath As String)
            MyBase.New("Periodic Backups", "PeriodicSystemBackups.xml")
            Me.DataPath = dataPath
        End Sub
    End Class

    Public Class AdministrationCalibration
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Fluid Calibration")
        End Sub
    End Class

    Public Class AdministrationSnifferTest
        Inherits AdministrationDataForm

        Public Sub New(dataPath As String)
            MyBase.New("Sniffer Tests", "SnifferTests.xml")
            Me.DataPath = dataPath
        End Sub
    End Class

End Namespace

Namespace Global.DataservAdministration.SystemCollection

    ''' <summary>The list of sister systems (other engines on the network).</summary>
    Public Class SystemCollection
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("Sister Systems")
        End Sub

        ''' <summary>Shows the systems of ds (read from fileName in dataPath) and opens the window.</summary>
        Public Sub DisplayForm(ds As DataSet, dataPath As String, fileName As String)
            Me.DataPath = dataPath
            Text = "Sister Systems - " & fileName
            ShowData(ds)
            Show()
        End Sub
    End Class

End Namespace
