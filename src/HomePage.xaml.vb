' Watches a SQL Server stored procedure for print jobs aimed at this machine and opens a
' MainWindow dialog for each new one. The flow runs from Window_Loaded, which starts the
' SqlDependency listener, to GetPrinterJob, which runs the query with a change notification
' attached, and then to FillPrintJobList, which reads the rows. When the data changes,
' dep_onchange calls GetPrinterJob again, which registers a fresh dependency. Any failure goes
' through ChangePrinterStatus("Failed"), which starts a one-second retry timer that calls
' RestartConnection once the configured count is reached. A second timer drives the clock label
' and forces a reconnect at fixed times of day.
Imports System.Configuration
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Security.Permissions
Imports System.Security
Imports EvlavelData
Imports System.Drawing
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class HomePage
    Public lstPrinterList As New ListBox

    Private Handler As String = String.Empty
    Private Pages As String = String.Empty
    Dim connectionString As String = ConfigurationManager.ConnectionStrings("EvlavelPrintJobConn").ConnectionString
    Dim IsEnableDebugging As Boolean = True
    Dim ShowDBConfig As Boolean = CBool(ConfigurationManager.AppSettings("ShowDBConfiguration").ToString)
    Dim RetryConnectionTime As String = ConfigurationManager.AppSettings("RetryConnectionTime").ToString
    Private cmdArguments As String() = Environment.GetCommandLineArgs()
    ''' <summary>
    ''' Retry timer that counts seconds after a failure. ChangePrinterStatus starts and stops it,
    ''' and Window_Loaded attaches its handler.
    ''' </summary>
    Private dispatcherTimer As New System.Windows.Threading.DispatcherTimer
    Public Sub New()

        InitializeComponent()
        StartTimer()

    End Sub

    ''' <summary>
    ''' Separate one-second timer that drives the clock label and the scheduled reconnects. It runs
    ''' for the whole life of the page.
    ''' </summary>
    Private dpTimer As Windows.Threading.DispatcherTimer

    Private Sub StartTimer()
        dpTimer = New Windows.Threading.DispatcherTimer
        dpTimer.Interval = TimeSpan.FromSeconds(1)
        AddHandler dpTimer.Tick, AddressOf TickMe

        dpTimer.Start()
    End Sub
    Private Sub TickMe()
        ' The parts are not zero-padded, so 07:05:03 shows as "7:5:3". The table below uses the
        ' same format.
        lblTimer.Text = TimeOfDay.Hour.ToString & ":" & TimeOfDay.Minute.ToString & ":" & TimeOfDay.Second.ToString

        Dim saRetryTimes As String() =
      New String() {"7:0:0", "10:0:0", "13:0:0",
                    "16:0:0", "19:0:0"}
        ' Because the text has seconds, a match happens in only one tick per listed hour, for
        ' example "13:0:0" at exactly 13:00:00.
        If saRetryTimes.Contains(lblTimer.Text) Then
            RestartConnection()
        End If
    End Sub
    ''' <summary>
    ''' Demands full SqlClient permission. On failure it logs the message and marks the status
    ''' Failed, which starts the retry countdown. It uses Dispatcher.Invoke because it can run on
    ''' the notification thread.
    ''' </summary>
    Private Function DoesUserHavePermission() As Boolean
        Try
            Dim clientPermission As New SqlClientPermission(PermissionState.Unrestricted)
            clientPermission.Demand()
            Return True
        Catch securityException As Exception
            Dispatcher.Invoke(Sub() Me.lbEventLog.Items.Add(securityException.Message))

            Dispatcher.Invoke(Sub() Me.ChangePrinterStatus("Failed"))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs on the UI thread at load and restart, and on a background thread when called from
    ''' dep_onchange. Each call registers a new one-shot dependency.
    ''' </summary>
    Public Sub GetPrinterJob()
        If Not DoesUserHavePermission() Then

        Else
            Using connection = New SqlConnection(connectionString)
                Using command = connection.CreateCommand()

                    Dim MachineName As New SqlParameter

                    MachineName.ParameterName = "@MachineName"

                    MachineName.Value = Environment.MachineName

                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "FetchJobCollection"
                    command.Parameters.Add(MachineName)
                    ' Clears any earlier notification request so the SqlDependency created next
                    ' can attach its own.
                    command.Notification = Nothing
                    ' The dependency must be attached before ExecuteReader, since the notification
                    ' is registered when the command runs. SqlDependency.Start must already have
                    ' been called for this connection string, which Window_Loaded and
                    ' RestartConnection do.
                    Dim dep = New SqlDependency(command)
                    AddHandler dep.OnChange, AddressOf dep_onchange

                    connection.Open()
                    Using reader = command.ExecuteReader()
                        FillPrintJobList(reader)

                    End Using
                End Using
            End Using
        End If

    End Sub


    ''' <summary>
    ''' Rows are assumed to hold the job ID in column 0 and strings in columns 1 to 7. A null or
    ''' non-string value in those columns throws, which lands in the Catch and marks the status
    ''' Failed.
    ''' </summary>
    Private Sub FillPrintJobList(ByVal dr As SqlDataReader)
        Try

            Dim EndDate As String
            Dim FirstName As String
            Dim LastName As String
            Dim MessageId As String
            Dim StartDate As String
            Dim PrinterId As String
            Dim Status As String
            Dim TransactionID As String

            ' Counts how many times a result set has been processed. The counter text must parse
            ' as an integer.
            Dispatcher.Invoke(Sub() Me.txtEventCall.Text = (Integer.Parse(txtEventCall.Text) + 1).ToString)


            EndDate = String.Empty
            FirstName = String.Empty
            LastName = String.Empty
            MessageId = String.Empty
            StartDate = String.Empty
            PrinterId = String.Empty
            Status = String.Empty
            TransactionID = String.Empty
            While dr.Read() = True

                ' Column 0 is the job ID and is checked against the print log, so a job opens only
                ' once; after the log is cleared, any job the procedure still returns opens again.
                ' The change notification runs this on a background thread, so the log is read on
                ' the UI thread.
                If Not Dispatcher.Invoke(Function() lbPrintLog.Items.Contains(dr.GetValue(0))) = True Then

                    ' The ID is logged before the printer check, so jobs for other machines are
                    ' also recorded and skipped on later passes.
                    Dispatcher.Invoke(Sub() Me.lbPrintLog.Items.Add(dr.GetValue(0)))

                    TransactionID = dr.GetValue(0).ToString ' Identify Print SQL JobID
                    EndDate = dr.GetString(1)
                    FirstName = dr.GetString(2)
                    LastName = dr.GetString(3)
                    MessageId = dr.GetString(4)
                    StartDate = dr.GetString(5)
                    PrinterId = dr.GetString(6)
                    Status = dr.GetString(7)
                    Dim printvalue As String = String.Empty
                    ' Element 0 of the command-line arguments is the executable path, so the first
                    ' user argument is at index 1. It is passed to MainWindow, or an empty string
                    ' when none was given.
                    If cmdArguments.Length > 1 Then
                        If cmdArguments(1) = "" Then
                            printvalue = ""
                        Else
                            printvalue = cmdArguments(1)
                        End If
                    Else
                        printvalue = ""
                    End If
                    ' A substring match against the machine name, so a printer ID such as
                    ' "PC1-Laser" matches machine "PC1".
                    If PrinterId.Contains(Environment.MachineName) Then
                        ' Dispatcher.Invoke is synchronous and ShowDialog is modal, so the reader
                        ' loop waits until each dialog closes before reading the next row.
                        Dispatcher.Invoke(Sub()

                                              Dim win As New MainWindow(EndDate, FirstName, LastName, MessageId, StartDate, PrinterId, Status, printvalue, TransactionID)

                                              win.ShowDialog()
                                          End Sub)
                    End If
                End If
            End While
        Catch ex As Exception
            Dispatcher.Invoke(Sub() Me.lbEventLog.Items.Add(ex.Message))

            Dispatcher.Invoke(Sub() Me.ChangePrinterStatus("Failed"))
        End Try
    End Sub

    ''' <summary>
    ''' Handles a one-shot change notification. On a Timeout source the listener is restarted first,
    ''' then the query runs again to collect new jobs and register the next dependency.
    ''' </summary>
    Private Sub dep_onchange(ByVal sender As Object, ByVal e As SqlNotificationEventArgs)
        Try
            If (e.Source = SqlNotificationSource.Timeout) Then
                SqlDependency.Stop(connectionString)
                SqlDependency.Start(connectionString)
            End If
            GetPrinterJob()
            Dim dep = DirectCast(sender, SqlDependency)
            ' The fired dependency will not notify again, so its handler is detached after the new
            ' one is in place.
            RemoveHandler dep.OnChange, AddressOf dep_onchange
        Catch ex As Exception

            Dispatcher.Invoke(Sub() Me.lbEventLog.Items.Add(ex.Message))

            Dispatcher.Invoke(Sub() Me.ChangePrinterStatus("Failed"))
        End Try

    End Sub

    ''' <summary>
    ''' Toggles this executable in the machine-wide Run key and flips the button text. Any text
    ''' other than "Run at system startup" takes the delete branch. Writing under LocalMachine needs
    ''' write access to that key.
    ''' </summary>
    Public Sub CreateRegEntry()
        Try
            Dim regKey As RegistryKey
            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
            If btnSetStartup.Content = "Run at system startup" Then
                regKey.SetValue("PrintTrackerClient", System.Windows.Forms.Application.ExecutablePath)
                btnSetStartup.Content = "Remove from system startup"
            Else
                ' Passing False makes a missing value a no-op instead of an exception.
                regKey.DeleteValue("PrintTrackerClient", False)
                btnSetStartup.Content = "Run at system startup"
            End If
            regKey.Close()
        Catch ex As SecurityException
            MessageBox.Show(ex.ToString)
        End Try
    End Sub

    Function CheckRegEntry() As Boolean
        Dim rv As Boolean = False
        Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", False)
        ' When the value is absent, GetValue returns Nothing, and VB string comparison treats
        ' Nothing as equal to "". So a missing entry gives False.
        If regKey.GetValue("PrintTrackerClient") <> "" Then
            rv = True
        End If
        regKey.Close()
        Return rv
    End Function

    ''' <summary>
    ''' The order matters here. The retry handler is attached before any failure can start the
    ''' timer, and SqlDependency.Start runs before GetPrinterJob registers its dependency.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Try

            AddHandler dispatcherTimer.Tick, AddressOf dispatcherTimer_Tick
            dispatcherTimer.Interval = TimeSpan.FromMilliseconds(1000)
            ' Setting the status to Good also stops the retry timer and collapses the retry label.
            ChangePrinterStatus("Good")

            lblDebuggingStatus.Text = "Debugging Mode: " & IsEnableDebugging.ToString
            ChangeVisibility()
            SqlDependency.Start(connectionString)
            GetPrinterJob()

            If IsEnableDebugging = False Then
                Me.Visibility = Windows.Visibility.Hidden
            End If
            If CheckRegEntry() Then
                btnSetStartup.Content = "Remove at system startup"
            Else
                btnSetStartup.Content = "Run at system startup"
            End If
        Catch ex As Exception

            Dispatcher.Invoke(Sub() Me.lbEventLog.Items.Add(ex.Message))
            Dispatcher.Invoke(Sub() Me.ChangePrinterStatus("Failed"))
        End Try

    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        Try
            ' Takes the tray icon away, then stops the listener that Window_Loaded started for this
            ' connection string.
            nIcon.Dispose()
            SqlDependency.Stop(connectionString)
        Catch ex As Exception

            Dispatcher.Invoke(Sub() Me.lbEventLog.Items.Add(ex.Message))
            Dispatcher.Invoke(Sub() Me.ChangePrinterStatus("Failed"))
        End Try
    End Sub

    Private Sub btnClearLog_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.lbPrintLog.Items.Clear()
        Catch ex As Exception


            Dispatcher.Invoke(Sub() Me.lbEventLog.Items.Add(ex.Message))
            Dispatcher.Invoke(Sub() Me.ChangePrinterStatus("Failed"))
        End Try

    End Sub

    ''' <summary>
    ''' "Failed" shows the error image and forces the window visible even when running in the
    ''' background. Stop followed by Start restarts the retry interval, but the counter is not
    ''' reset. Any other value shows the good image and stops the countdown.
    ''' </summary>
    Private Sub ChangePrinterStatus(Status As String)
        If Status = "Failed" Then
            lblDebuggingStatus.Visibility = Windows.Visibility.Visible

            imgPrinterStatusError.Visibility = Windows.Visibility.Visible
            imgPrinterStatusGood.Visibility = Windows.Visibility.Hidden
            dispatcherTimer.Stop()
            LoadTimerToRetryConnection()
            lblRetryConnection.Visibility = Windows.Visibility.Visible

            Me.Visibility = Windows.Visibility.Visible

        Else
            imgPrinterStatusError.Visibility = Windows.Visibility.Hidden
            imgPrinterStatusGood.Visibility = Windows.Visibility.Visible
            lblRetryConnection.Visibility = Windows.Visibility.Collapsed
            dispatcherTimer.Stop()
        End If
    End Sub


    ''' <summary>
    ''' When debugging is off, the log and counter controls are collapsed.
    ''' </summary>
    Private Sub ChangeVisibility()
        If IsEnableDebugging = False Then
            lbEventLog.Visibility = Windows.Visibility.Collapsed
            btnClearLog.Visibility = Windows.Visibility.Collapsed
            txtEventCall.Visibility = Windows.Visibility.Collapsed
            lbPrintLog.Visibility = Windows.Visibility.Collapsed
            btnClearException.Visibility = Windows.Visibility.Collapsed
        End If
        If ShowDBConfig Then
            ' Shows only the part before "Password". For example, "Data Source=srv;User
            ' ID=u;Password=p" displays "Data Source=srv;User ID=u;". The match is case-sensitive.
            Dim passwordIndex As Integer = connectionString.IndexOf("Password")
            If passwordIndex >= 0 Then
                lbDatabaseInfo.Text = connectionString.Substring(0, passwordIndex)
            Else
                lbDatabaseInfo.Text = connectionString
            End If
        End If

    End Sub
    Private Sub btnClearException_Click(sender As Object, e As RoutedEventArgs)
        Try
            Me.lbEventLog.Items.Clear()
        Catch ex As Exception

            Dispatcher.Invoke(Sub() Me.lbEventLog.Items.Add(ex.Message))
            Dispatcher.Invoke(Sub() Me.ChangePrinterStatus("Failed"))
        End Try
    End Sub

    Private Sub btnRestart_Click(sender As Object, e As RoutedEventArgs)
        Me.RestartConnection()
    End Sub
    ''' <summary>
    ''' Rereads the connection string from configuration and restarts the listener. It then resets
    ''' the status and runs the query again so a new dependency is registered. A failure here
    ''' restarts the retry timer through ChangePrinterStatus.
    ''' </summary>
    Private Sub RestartConnection()
        Try
            Dim connectionString As String = ConfigurationManager.ConnectionStrings("EvlavelPrintJobConn").ConnectionString
            SqlDependency.Stop(connectionString)
            SqlDependency.Start(connectionString)
            ChangePrinterStatus("Good")
            lblDebuggingStatus.Text = "Debugging Mode: " & IsEnableDebugging.ToString
            ChangeVisibility()
            Me.GetPrinterJob()
        Catch ex As Exception
            Dispatcher.Invoke(Sub() Me.lbEventLog.Items.Add(ex.Message))
            Dispatcher.Invoke(Sub() Me.ChangePrinterStatus("Failed"))

        End Try
    End Sub
    Private Sub Window_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        ' Lets the user drag the window by pressing the left button anywhere on it.
        Me.DragMove()
    End Sub

    Private WithEvents nIcon As New System.Windows.Forms.NotifyIcon
    Private Sub btnRunInBackground_Click(sender As Object, e As RoutedEventArgs)

        Me.Visibility = Windows.Visibility.Hidden
        ' Loads the tray icon from the application's embedded resources through a pack URI.
        Dim iStream As System.IO.Stream = System.Windows.Application.GetResourceStream(New Uri("pack://application:,,,/KHPrintControlClient;component/Images/Iconshow-Hardware-Printer.ico")).Stream
        nIcon.Icon = New System.Drawing.Icon(iStream)
        nIcon.Visible = True
        ' Shows the tray icon with a two-second balloon so the hidden window can be brought back
        ' by double-clicking it.
        nIcon.ShowBalloonTip(2000, "Print Tracker", "Application is running in background", System.Windows.Forms.ToolTipIcon.Info)

    End Sub

    Private Sub nIcon_DoubleClick(ByVal Sender As Object, ByVal e As EventArgs) Handles nIcon.DoubleClick
        If Me.Visibility = Windows.Visibility.Hidden Then
            Me.Visibility = Windows.Visibility.Visible
        End If
        Me.Activate()
    End Sub

    Public Sub LoadTimerToRetryConnection()
        dispatcherTimer.Start()

    End Sub

    ''' <summary>
    ''' Counts up once per second while a failure is shown. With RetryConnectionTime "30", the first
    ''' tick sets the counter to "1" and the tooltip to 29 seconds. The reconnect fires when the
    ''' counter text equals "30".
    ''' </summary>
    Private Sub dispatcherTimer_Tick(ByVal sender As Object, e As EventArgs)
        lblRetryConnection.Content = (Integer.Parse(lblRetryConnection.Content) + 1).ToString
        lblRetryConnection.ToolTip = "SQL server connection failed, System will retry after " & (CDbl(RetryConnectionTime) - Integer.Parse(lblRetryConnection.Content)).ToString & " Seconds"
        ' This is a plain string comparison with the configured text, so the counter must reach
        ' that exact spelling.
        If lblRetryConnection.Content = RetryConnectionTime Then
            ' If the restart fails, ChangePrinterStatus("Failed") restarts the timer, and the
            ' counter is reset to 0 for the next round.
            Me.RestartConnection()
            lblRetryConnection.Content = "0"
        End If
    End Sub

    Private Sub btnSetStartup_Click(sender As Object, e As RoutedEventArgs)

        CreateRegEntry()
    End Sub

End Class
