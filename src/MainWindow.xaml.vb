' Shows a small window at the lower right of the work area that ties a print job to a matter
' before the job is recorded. The constructor fills the fields from its arguments and settles the
' handler code. It takes the argument first, then a per-user registry value, and otherwise asks
' the user to type it. It then loads that handler's most recent matter through a stored procedure,
' and the lookup dialog can replace that matter. OK, once a matter is present, and Cancel both
' write the job with status "Printed" or "Cancelled" through a second stored procedure, then close
' the window.
Imports System.Data.OleDb
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input
Imports KeyhouseData
Imports KHWPFMatSearch
Imports Microsoft.Win32

Public Class MainWindow
    ''' <summary>
    ''' Handler code used by GetCurrentCase and the matter lookup; set in the constructor and
    ''' changed afterwards only when the handler box loses focus with different text.
    ''' </summary>
    Dim _sHandler As String = String.Empty
    ''' <summary>
    ''' Data object shared by the recent-matter query, the job update and the registry subkey names;
    ''' the lookup builds its own.
    ''' </summary>
    Dim oKhData = New KHData
    Dim JobId As String = String.Empty
    Dim JobUniqueId As String = String.Empty
    ''' <summary>
    ''' Read once when the window is created; a missing setting makes ToString throw on Nothing, and
    ''' CBool needs a value such as "True" or "False".
    ''' </summary>
    Dim IsFileNameEditable As Boolean = CBool(System.Configuration.ConfigurationManager.AppSettings("IsFileNameEditable").ToString())
    Dim OriginalFileName As String = String.Empty

    Public Sub New(ByVal JobId As String, ByVal FileName As String,
                   ByVal DeviceName As String, ByVal NoOfPages As String,
                   ByVal LoggedInUser As String, ByVal MachineName As String, ByVal Status As String, ByVal LoggedInHandler As String, ByVal JobUniqueId As String)

        ' This call is required by the designer.
        InitializeComponent()
        PlaceLowerRight()
        ' Add any initialization after the InitializeComponent() call.
        Me.JobId = JobId
        txtFileName.Text = FileName
        ' The name as passed in is kept apart from the box, so the application type stored with
        ' the job follows it even if the user edits the file name.
        OriginalFileName = FileName
        txtDeviceName.Text = DeviceName
        txtNoOfPages.Text = NoOfPages
        txtLoggedInUser.Text = LoggedInUser
        txtMachineName.Text = MachineName
        txtLoggedInHandler.Text = LoggedInHandler
        Me.JobUniqueId = JobUniqueId
        ' Runs before Window_Loaded applies the editable setting, so it sees the read-only state
        ' from the markup.
        If txtFileName.IsReadOnly = False Then txtFileName.Focus()
        ' Checking if handler code is passed
        If LoggedInHandler = String.Empty Then
            ' A Nothing return compares equal to "" in VB, so it takes the same path as an empty
            ' value: the box is opened for typing and the LostFocus handler picks up what is
            ' entered.
            Dim sLoggedInHandler As String = GetCurrentWindowsLoginID()
            If Not sLoggedInHandler = "" Then
                txtLoggedInHandler.Text = sLoggedInHandler
            Else
                txtLoggedInHandler.IsReadOnly = False
                txtLoggedInHandler.Focus()
                MessageBox.Show("Application unable to capture Hanlder Code, Please enter Logged In Handler Code")
            End If
            _sHandler = txtLoggedInHandler.Text
        Else
            _sHandler = LoggedInHandler
            txtLoggedInHandler.Text = _sHandler
        End If
        ' Uses whichever handler was settled above, which may still be empty at this point.
        GetCurrentCase()
    End Sub

    ' A handler code typed into the box replaces the empty one, and the most recent matter is read
    ' again for it.
    Private Sub txtLoggedInHandler_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtLoggedInHandler.LostFocus
        If _sHandler <> txtLoggedInHandler.Text Then
            _sHandler = txtLoggedInHandler.Text
            GetCurrentCase()
        End If
    End Sub

    ''' <summary>
    ''' Uses the Width and Height from the markup, so the window sits flush against the bottom-right
    ''' corner of the work area, which excludes the taskbar.
    ''' </summary>
    Private Sub PlaceLowerRight()
        Dim desktopWorkingArea As System.Windows.Rect = System.Windows.SystemParameters.WorkArea
        Me.Left = desktopWorkingArea.Right - Me.Width
        Me.Top = desktopWorkingArea.Bottom - Me.Height
    End Sub


    ''' <summary>
    ''' Cancel records the job without asking for a matter, so every closed window leaves a row.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        AddPrintJobDetails("Cancelled")
        Close()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        ' Without a matter nothing is written and the window stays open, showing the error label.
        If ValidateMandatoryFields() = True Then
            AddPrintJobDetails("Printed")
            Close()
        End If
    End Sub

    Private Sub btnMatterLookup_Click(sender As Object, e As RoutedEventArgs)
        Me.lblErrorMsg.Content += ""
        Dim bCancel As Boolean
        Dim oSearchList As New List(Of MatterSearchChoice)
        ' The dialog is offered one default "Select" choice.
        Dim oDefaultSearch As New MatterSearchChoice
        oDefaultSearch.ButtonOption = "Select"
        oDefaultSearch.DefaultOption = True
        oSearchList.Add(oDefaultSearch)
        ' The lookup gets its own data object and closes it right after the dialog returns,
        ' leaving oKhData open.
        Dim oLookupData As New KHData
        Dim oMSearch As New MatSearch
        oMSearch.oConn = oLookupData

        Dim omsFinal As MatterListEntry = Nothing
        Dim oXmlDoc As System.Xml.XmlDocument = Nothing
        oMSearch.AdvancedMatterSearchForFramework(Window.GetWindow(Me), New IntPtr, _sHandler, "", bCancel, oSearchList, omsFinal, False, False, False, "", oXmlDoc)
        oLookupData.CloseConnection()
        ' If no entry was chosen, the current matter and labels stay as they were.
        If omsFinal IsNot Nothing Then
            Me.txtCase.Text = omsFinal.Matter
            Me.lblCase.Visibility = Visibility.Visible
            Me.lblMatterDescription.Visibility = Visibility.Visible
            Me.lblCase.Text = omsFinal.Name
            Me.lblMatterDescription.Text = omsFinal.Description
        End If

    End Sub

    ''' <summary>
    ''' Writes one row of job details through the stored procedure. OleDb binds parameters by
    ''' position, so this order must match the procedure. Errors are shown and then swallowed, so
    ''' both callers close the window anyway.
    ''' </summary>
    Private Sub AddPrintJobDetails(ByVal Status As String)
        Try
            ' The bound 7 gives eight slots, indices 0 to 7.
            Dim oParam(7) As OleDbParameter
            oParam(0) = New OleDbParameter("@JobId", JobId)
            oParam(1) = New OleDbParameter("@MatterCode", txtCase.Text.Trim())
            oParam(2) = New OleDbParameter("@FileName", txtFileName.Text.Trim())
            oParam(3) = New OleDbParameter("@SystemIP", txtSystemIP.Text.Trim())
            oParam(4) = New OleDbParameter("@Status", Status)
            oParam(5) = New OleDbParameter("@JobUniqueId", JobUniqueId)
            ' Read from the box rather than _sHandler; the two differ only if the box was edited
            ' without losing focus.
            oParam(6) = New OleDbParameter("@Handler", txtLoggedInHandler.Text)
            ' Uses the name as passed in, not the edited box text.
            oParam(7) = New OleDbParameter("@ApplicationType", GetApplicationTypebyFileName(OriginalFileName.Trim()))
            oKhData.ExecuteNonQuery("ky_UpdateMatterDetailsForPrintJob", oParam)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Function ValidateMandatoryFields() As Boolean
        Dim blnCanSave = True
        ' Only an empty box fails the check.
        If txtCase.Text = "" Then
            lblErrorMsg.Content = "Please select matter."
            blnCanSave = False
        End If

        ' Clears an earlier error once the check passes.
        If blnCanSave = True Then lblErrorMsg.Content = String.Empty
        Return blnCanSave
    End Function
    Public Sub GetCurrentCase()
        Dim oDtCaseList As New DataTable
        Dim CaseRow As DataRow = Nothing
        Try
            Dim oParam(0) As OleDbParameter
            ' The handler code goes in as @JOBNAME, and only the first row returned is used; no
            ' rows leaves the fields unchanged.
            oParam(0) = New OleDbParameter("@JOBNAME", _sHandler)
            oDtCaseList = oKhData.FillDataTable("ky_NETPGetMostRecentMatterHeader", oParam)

            If Not oDtCaseList Is Nothing Then
                If oDtCaseList.Rows.Count > 0 Then
                    CaseRow = oDtCaseList.Rows(0)
                    ' The field values convert implicitly to String. A DBNull value throws and is
                    ' reported by the Catch, leaving the fields already set in place.
                    Me.txtCase.Text = CaseRow("CODE")
                    Me.lblCase.Visibility = Visibility.Visible
                    Me.lblMatterDescription.Visibility = Visibility.Visible
                    Me.lblCase.Text = CaseRow("Name")
                    Me.lblMatterDescription.Text = CaseRow("DESCRIPTION")
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    Private Sub MainWindow_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' DragMove lets the borderless area of the window be dragged with the left button.
        MyBase.OnMouseLeftButtonDown(e)
        DragMove()

    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        If IsFileNameEditable = True Then
            txtFileName.IsReadOnly = False
        Else
            txtFileName.IsReadOnly = True
        End If
        ' The address is read once, when the window loads.
        txtSystemIP.Text = GetLocalIPAddress()
    End Sub

    Public Function GetLocalIPAddress() As String
        Dim sHostName As String = Dns.GetHostName()
        ' Takes the first address resolved for the host name, whatever its address family.
        Dim sIpAddress As String = Dns.GetHostByName(sHostName).AddressList(0).ToString()
        Return sIpAddress
    End Function

    ''' <summary>
    ''' Reads the handler code stored as KHDesktopHandler under the key from GetAppRegistryKey, then
    ''' the server subkey, then the database subkey, creating missing subkeys on the way. It returns
    ''' Nothing when a level cannot be opened or created, and an empty string when the value is
    ''' absent.
    ''' </summary>
    Public Function GetCurrentWindowsLoginID() As String
        Dim LMKey As RegistryKey = Nothing
        Dim CUKey As RegistryKey

        CUKey = GetAppRegistryKey()
        Try
            ' Failures here are swallowed so the create attempt below can run instead.
            LMKey = CUKey.OpenSubKey(oKhData.KeyhouseServer, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch
        End Try
        If LMKey Is Nothing Then
            Try
                LMKey = CUKey.CreateSubKey(oKhData.KeyhouseServer, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch
            End Try
        End If

        If LMKey Is Nothing Then
            If CUKey IsNot Nothing Then CUKey.Close()
            Exit Function
        End If

        Dim MainKey As RegistryKey = Nothing
        Try
            MainKey = LMKey.OpenSubKey(oKhData.KeyhouseDatabase, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch
        End Try
        If MainKey Is Nothing Then
            Try
                MainKey = LMKey.CreateSubKey(oKhData.KeyhouseDatabase, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch
            End Try
        End If
        ' The parent keys are closed once the database subkey is held.
        LMKey.Close()
        CUKey.Close()
        If MainKey Is Nothing Then
            Exit Function
        End If
        Dim sHandler As String = CStr(MainKey.GetValue("KHDesktopHandler", ""))
        MainKey.Close()
        Return sHandler
    End Function


    ''' <summary>
    ''' Opens Software and then the two named subkeys below it in the current user's hive, creating
    ''' each one that cannot be opened. It returns Nothing if any level fails. The returned key
    ''' belongs to the caller, who must close it; the intermediate keys are closed here.
    ''' </summary>
    Friend Shared Function GetAppRegistryKey() As Microsoft.Win32.RegistryKey
        Dim CUKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            CUKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software",
                  Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try

        If CUKey Is Nothing Then
            Try
                CUKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software",
                     Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If CUKey Is Nothing Then
            Return Nothing
        End If

        Dim AppsKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            AppsKey = CUKey.OpenSubKey("Keyhouse",
            Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try

        If AppsKey Is Nothing Then
            Try
                AppsKey = CUKey.CreateSubKey("Keyhouse",
                   Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If AppsKey Is Nothing Then
            Return Nothing
        End If

        Dim MainKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            MainKey = AppsKey.OpenSubKey("KHFramework",
             Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try

        If MainKey Is Nothing Then
            Try
                MainKey = AppsKey.CreateSubKey("KHFramework",
                   Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        AppsKey.Close()
        CUKey.Close()
        Return MainKey

    End Function

    ' Added Function for retreving application Type bases on selected file to be printed
    Public Function GetApplicationTypebyFileName(ByVal FileName As String) As String
        ' Covers names that have neither an extension nor a keyword.
        Dim AppType As String = "Unknown Type"
        ' A root is prefixed only so Path.GetExtension sees a path; for example, "notes.txt"
        ' becomes "C:\notes.txt" and gives ".txt".
        Dim strFilePath As String = String.Format("C:\{0}", FileName)
        ' The path is lowercased first, so the cases below only need lowercase keys, e.g.
        ' "Report.PDF" gives ".pdf" and "Adobe Document".
        Dim extension As String = Path.GetExtension(strFilePath.ToLower)
        ' Names without an extension are matched on keywords in the lowercased name, and the first
        ' Case that holds returns at once.
        If extension = String.Empty Then
            FileName = FileName.ToLower
            Select Case True
                Case FileName.Contains("outlook")
                    AppType = "Microsoft Outlook"
                    Return AppType
                Case FileName.Contains("wlmailhtml")
                    AppType = "Windows Live Mail"
                    Return AppType
                Case FileName.Contains("microsoft word")
                    AppType = "Microsoft Word"
                    Return AppType
                Case FileName.Contains("microsoft excel")
                    AppType = "Microsoft Excel"
                    Return AppType
                Case FileName.Contains("notepad")
                    AppType = "Notepad"
                    Return AppType
            End Select
        End If
        Select Case extension
            Case ".pdf"
                AppType = "Adobe Document"
            Case ".doc"
                AppType = "Microsoft Word 97/2000/XP/2003"
            Case ".docx"
                AppType = "Microsoft Word 2007/2010"
            Case ".xls"
                AppType = "Microsoft Excel 97/2000/XP/2003"
            Case ".xlsx"
                AppType = "Microsoft Excel 2007/2010"
            Case ".txt"
                AppType = "Notepad"
            Case ".rtf"
                AppType = "WordPad"
            Case ".ppt"
                AppType = "Microsoft Powerpoint 97/2000/XP/2003"
            Case ".pptx"
                AppType = "Microsoft Powerpoint 2007/2010"
            Case ".xps"
                AppType = "XML Paper Specification Document"
            ' Any other extension is returned as it stands; for example, "data.csv" gives ".csv".
            Case Else
                AppType = extension
        End Select
        ' Reached by names with no extension that matched no keyword, replacing the Case Else
        ' result; for example, "Untitled" gives "Unknown Type Document".
        If extension = String.Empty Then
            AppType = "Unknown Type Document"
        End If
        Return AppType
    End Function
End Class
