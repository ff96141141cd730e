Imports System.ComponentModel
Imports System.Threading

''' <summary>
''' The figures behind the main window's health indicator, for the signed-in user's working sites.
''' One instance lives in the application resources ("HealthProblems"); MainWindow calls Refresh
''' from its health worker every 30 seconds and RefreshText after a language switch. The counts
''' come from DAL.HealthProblems (-1 while the database cannot be reached).
''' </summary>
Public Class HealthProblems
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' A last manual backup older than this many days counts as old.
    ''' </summary>
    Private Const OLDBACKUPDAYS As Integer = 30

    ''' <summary>
    ''' Shared, because a panel save or delete rechecks it without an instance at hand.
    ''' </summary>
    Private Shared _panelConnectionLimit As Integer

    Private _transactionsHealthProblem As Integer
    Private _numberOfInactivePanels As Integer
    Private _databaseSizeHealthProblem As Double
    ''' <summary>
    ''' True until the first Refresh, so no backup problem shows before anything was read.
    ''' </summary>
    Private _databaseBackupExists As Boolean = True
    Private _backupIsOld As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Open alarms (new or held) on the working sites, counted up to 1000.
    ''' </summary>
    Public ReadOnly Property TransactionsHealthProblem As Integer
        Get
            Return _transactionsHealthProblem
        End Get
    End Property

    Public ReadOnly Property NumberOfInactivePanels As Integer
        Get
            Return _numberOfInactivePanels
        End Get
    End Property

    ''' <summary>
    ''' The most panels that share one connection, or 0 while no connection is shared.
    ''' </summary>
    Public ReadOnly Property PanelConnectionLimit As Integer
        Get
            Return _panelConnectionLimit
        End Get
    End Property

    ''' <summary>
    ''' Gigabytes counted against the database size limit (DatabaseMaintenance.DatabaseSize);
    ''' MainWindow warns from 7.5.
    ''' </summary>
    Public ReadOnly Property DatabaseSizeHealthProblem As Double
        Get
            Return _databaseSizeHealthProblem
        End Get
    End Property

    Public ReadOnly Property DatabaseBackupExists As Boolean
        Get
            Return _databaseBackupExists
        End Get
    End Property

    Public ReadOnly Property BackupIsOld As Boolean
        Get
            Return _backupIsOld
        End Get
    End Property

    ''' <summary>
    ''' Reads every figure again. Without a signed-in ValvivioPrincipal the figures stay as they
    ''' are.
    ''' </summary>
    Public Sub Refresh()
        Dim principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal Is Nothing Then Exit Sub

        _transactionsHealthProblem = DAL.HealthProblems.GetHealthProblemTransactions(principal)
        _numberOfInactivePanels = DAL.HealthProblems.GetInactivePanels(principal)
        CheckPanelConnectionCount()

        Dim dbMaintenance As New DatabaseMaintenance
        Dim gbLimit As Double, gbUsed As Double
        dbMaintenance.DatabaseSize(gbLimit, gbUsed)
        _databaseSizeHealthProblem = gbLimit

        Dim lastBackup As Date
        _databaseBackupExists = dbMaintenance.LastManualBackup(lastBackup)
        _backupIsOld = _databaseBackupExists AndAlso lastBackup < Now.AddDays(-OLDBACKUPDAYS)

        RefreshText()
    End Sub

    ''' <summary>
    ''' Tells the bindings to read every figure again, so the popup shows them formatted for the
    ''' current culture.
    ''' </summary>
    Public Sub RefreshText()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
    End Sub

    ''' <summary>
    ''' Rechecks how many panels share one connection; runs after a panel is saved or deleted and
    ''' on every Refresh.
    ''' </summary>
    Public Shared Sub CheckPanelConnectionCount()
        Dim highest As Integer = DAL.HealthProblems.GetPanelConnectionCounts(TryCast(Thread.CurrentPrincipal, ValvivioPrincipal))
        _panelConnectionLimit = If(highest > 1, highest, 0)
    End Sub

End Class
