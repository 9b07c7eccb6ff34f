' Stand-in for KHWPFMatSearch, the matter search dialog, which can't be had here.
' A modal window built in code lists the matters that oConn holds and hands back the one chosen.
Imports System.Collections.Generic
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports KeyhouseData

Namespace KHWPFMatSearch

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

        Public Property oConn As KHData

        ''' <summary>
        ''' Sets entry to the matter chosen with a choice button, or to Nothing when the dialog is
        ''' cancelled or closed. The arguments after entry are taken and left alone.
        ''' </summary>
        Public Sub AdvancedMatterSearchForFramework(ByVal owner As Window, ByVal hwnd As IntPtr, ByVal handler As String, ByVal searchText As String, ByRef lDoSearch As Boolean, ByVal choices As List(Of MatterSearchChoice), ByRef entry As MatterListEntry, ByVal option1 As Boolean, ByVal option2 As Boolean, ByVal option3 As Boolean, ByVal sOption As String, ByRef xDocument As Xml.XmlDocument)
            Dim oMatters As DataTable = oConn.Matters
            Dim oChosen As MatterListEntry = Nothing
            Dim txtSearch As New TextBox With {.Text = searchText}
            Dim lstMatters As New ListBox With {.Height = 200, .Margin = New Thickness(0, 4, 0, 4)}
            Dim pnlButtons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            Dim pnlMain As New StackPanel With {.Margin = New Thickness(10)}
            pnlMain.Children.Add(txtSearch)
            pnlMain.Children.Add(lstMatters)
            pnlMain.Children.Add(pnlButtons)
            Dim oDialog As New Window With {.Title = "Matter Search", .Owner = owner, .Content = pnlMain, .Width = 480,
                .SizeToContent = SizeToContent.Height, .WindowStartupLocation = WindowStartupLocation.CenterOwner}

            Dim FillList As Action = Sub()
                                         lstMatters.Items.Clear()
                                         For Each oRow As DataRow In oMatters.Rows
                                             If {"CODE", "Name", "DESCRIPTION"}.Any(Function(sColumn) oRow(sColumn).ToString().IndexOf(txtSearch.Text, StringComparison.OrdinalIgnoreCase) >= 0) Then
                                                 lstMatters.Items.Add(New ListBoxItem With {.Content = oRow("CODE") & "   " & oRow("Name") & "   " & oRow("DESCRIPTION"),
                                                     .Tag = New MatterListEntry With {.Matter = oRow("CODE").ToString(), .Name = oRow("Name").ToString(), .Description = oRow("DESCRIPTION").ToString()}})
                                             End If
                                         Next
                                     End Sub
            AddHandler txtSearch.TextChanged, Sub() FillList()
            FillList()

            For Each oChoice As MatterSearchChoice In choices
                Dim btnChoice As New Button With {.Content = oChoice.ButtonOption, .IsDefault = oChoice.DefaultOption, .Width = 80, .Margin = New Thickness(4)}
                AddHandler btnChoice.Click, Sub()
                                                If lstMatters.SelectedItem IsNot Nothing Then
                                                    oChosen = DirectCast(DirectCast(lstMatters.SelectedItem, ListBoxItem).Tag, MatterListEntry)
                                                    oDialog.Close()
                                                End If
                                            End Sub
                pnlButtons.Children.Add(btnChoice)
            Next
            pnlButtons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .Width = 80, .Margin = New Thickness(4)})

            oDialog.ShowDialog()
            entry = oChosen
        End Sub

    End Class

End Namespace
