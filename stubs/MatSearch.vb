' Stand-in for KHWPFMatSearch, the practice system's matter search, which no registry serves.
' AdvancedMatterSearchForFramework shows a small modal dialog that searches the matters through
' oConn and the stored procedure ky_NETSearchMatters (Matters.sql beside this file), and hands
' back the matter chosen with one of the given buttons.
Namespace KHWPFMatSearch

    Public Class MatterSearchChoice
        Public ButtonOption As String
        Public DefaultOption As Boolean
    End Class

    Public Class MatterListEntry
        Public Matter As String
        Public Name As String
        Public Description As String

        Public Overrides Function ToString() As String
            Return Matter & "  " & Name
        End Function
    End Class

    Public Class MatSearch

        Public oConn As KeyhouseData.KHData

        ' Owner handle, handler, the three flags and the last string are accepted and left alone.
        Public Sub AdvancedMatterSearchForFramework(ByVal oOwner As Window, ByVal hOwner As IntPtr, ByVal sHandler As String, ByVal sSearchText As String, ByRef AllWindowsClosed As Boolean, ByVal oChoices As List(Of MatterSearchChoice), ByRef oMatt As MatterListEntry, ByVal bFlag1 As Boolean, ByVal bFlag2 As Boolean, ByVal bFlag3 As Boolean, ByVal sOption As String, ByRef xmlSearchResults As XmlDocument)
            Dim oChosen As MatterListEntry = Nothing
            Dim txtSearch As New TextBox With {.Text = sSearchText, .Margin = New Thickness(8)}
            Dim lstMatters As New ListBox With {.Height = 200, .Margin = New Thickness(8, 0, 8, 0)}
            Dim pnlButtons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(8)}
            Dim pnlDialog As New StackPanel
            pnlDialog.Children.Add(txtSearch)
            pnlDialog.Children.Add(lstMatters)
            pnlDialog.Children.Add(pnlButtons)
            Dim oDialog As New Window With {.Title = "Matter Search", .Owner = oOwner, .Width = 400, .SizeToContent = SizeToContent.Height, .ResizeMode = ResizeMode.NoResize, .WindowStartupLocation = WindowStartupLocation.CenterOwner, .Content = pnlDialog}

            For Each oChoice As MatterSearchChoice In oChoices
                Dim btnChoice As New Button With {.Content = oChoice.ButtonOption, .IsDefault = oChoice.DefaultOption, .MinWidth = 75, .Margin = New Thickness(4, 0, 0, 0)}
                AddHandler btnChoice.Click,
                    Sub()
                        If lstMatters.SelectedItem IsNot Nothing Then
                            oChosen = lstMatters.SelectedItem
                            oDialog.Close()
                        End If
                    End Sub
                pnlButtons.Children.Add(btnChoice)
            Next

            AddHandler txtSearch.TextChanged, Sub() FillMatters(lstMatters, txtSearch.Text)
            FillMatters(lstMatters, sSearchText)
            oDialog.ShowDialog()
            oMatt = oChosen
        End Sub

        Private Sub FillMatters(ByVal lstMatters As ListBox, ByVal sSearch As String)
            Dim oParams(0) As OleDbParameter
            oParams(0) = New OleDbParameter("@SEARCH", sSearch)
            lstMatters.Items.Clear()
            For Each odr As DataRow In oConn.FillDataTable("ky_NETSearchMatters", oParams).Rows
                lstMatters.Items.Add(New MatterListEntry With {.Matter = odr("CODE").ToString(), .Name = odr("Name").ToString(), .Description = odr("DESCRIPTION").ToString()})
            Next
        End Sub

    End Class

End Namespace
