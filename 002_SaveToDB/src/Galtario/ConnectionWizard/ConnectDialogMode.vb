Namespace Galtario.ConnectionWizard
''' <summary>
''' What the connection wizard is run for. The wizard's own code uses the first name of each pair,
''' the ribbon entries in DbApp the second; both names of a pair are one value, so every ribbon
''' entry reaches the wizard steps and finishing code meant for it.
''' </summary>
Friend Enum ConnectDialogMode
    ''' <summary>Insert a database object as a connected table (Connect to database).</summary>
    InsertTable = 0
    ConnectTables = InsertTable
    ''' <summary>Insert a database object as a connected pivot table.</summary>
    InsertPivotTable = 1
    ConnectPivot = InsertPivotTable
    ''' <summary>Change the object and connection of the active connected table.</summary>
    ChangeQuery = 2
    ConfigureQuery = ChangeQuery
    ''' <summary>Change the connection and query list of the active connected table.</summary>
    ChangeConnection = 3
    ConfigureQueryList = ChangeConnection
    ''' <summary>Publish the active Excel table to a new database table.</summary>
    PublishTable = 4
    PublishQuery = PublishTable
    ''' <summary>Choose the table and fields the active table is merged into.</summary>
    ColumnChanges = 5
    MergeData = ColumnChanges
    ''' <summary>Change the connection of chosen connected tables of the workbook.</summary>
    ChangeSourceFile = 6
    SetupServers = ChangeSourceFile
    ''' <summary>Create a configuration workbook of the configuration objects of a database.</summary>
    EnableAddInDialog = 7
    MakeFramework = EnableAddInDialog
    ''' <summary>Install or remove the configuration objects in a database.</summary>
    DisableAddInDialog = 8
    ConnectLogin = DisableAddInDialog
End Enum
End Namespace
