' Stand-in for Keyhouse's KHWPFMatSearch library, which no registry serves: only what
' btnMatterLookup_Click uses. A modal dialog lists the handler's matters, read through oConn.
Public Class MatterSearchChoice
    Public Property ButtonOption As String
    Public Property DefaultOption As Boolean
End Class

Public Class MatterListEntry
    Public Property Matter As String
    Public Property Name As String
    Public Property Description As String
End Class

Public Class MatSearch
    Public oConn As KHData

    ' Only the owner, the handler, the choices and the two ByRef results are used; the other
    ' arguments stay unused.
    Public Sub AdvancedMatterSearchForFramework(ByVal oOwner As Window, ByVal hOwner As IntPtr, ByVal sHandler As String,
                                                ByVal sSearch As String, ByRef bCancel As Boolean,
                                                ByVal oSearchList As List(Of MatterSearchChoice), ByRef omsFinal As MatterListEntry,
                                                ByVal bOption1 As Boolean, ByVal bOption2 As Boolean, ByVal bOption3 As Boolean,
                                                ByVal sOption As String, ByRef oXmlDoc As System.Xml.XmlDocument)
        Dim oParam(0) As OleDbParameter
        oParam(0) = New OleDbParameter("@JOBNAME", sHandler)
        Dim oDtMatterList As DataTable = oConn.FillDataTable("ky_NETPGetMostRecentMatterHeader", oParam)

        Dim lbMatters As New ListBox
        For Each oRow As DataRow In oDtMatterList.Rows
            Dim oEntry As New MatterListEntry
            oEntry.Matter = oRow("CODE").ToString
            oEntry.Name = oRow("Name").ToString
            oEntry.Description = oRow("DESCRIPTION").ToString
            lbMatters.Items.Add(New ListBoxItem With {.Content = oEntry.Matter & " - " & oEntry.Name, .Tag = oEntry})
        Next

        Dim btnChoose As New Button With {.Content = oSearchList.Find(Function(o) o.DefaultOption).ButtonOption, .Margin = New Thickness(0, 5, 0, 0)}
        DockPanel.SetDock(btnChoose, Dock.Bottom)
        Dim oPanel As New DockPanel With {.Margin = New Thickness(10)}
        oPanel.Children.Add(btnChoose)
        oPanel.Children.Add(lbMatters)

        Dim oDialog As New Window With {.Title = "Matter Search", .Width = 400, .Height = 300, .Owner = oOwner,
                                        .WindowStartupLocation = WindowStartupLocation.CenterOwner, .Content = oPanel}
        Dim oChosen As MatterListEntry = Nothing
        AddHandler btnChoose.Click, Sub()
                                        If lbMatters.SelectedItem IsNot Nothing Then
                                            oChosen = CType(lbMatters.SelectedItem, ListBoxItem).Tag
                                            oDialog.DialogResult = True
                                        End If
                                    End Sub
        oDialog.ShowDialog()

        omsFinal = oChosen
        bCancel = oChosen Is Nothing
    End Sub
End Class
