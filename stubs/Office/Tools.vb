' Stand-in for the VSTO runtime (Microsoft.Office.Tools): the add-in base that hands Application
' and CustomTaskPanes to the add-in, and task panes, each shown as its control in a Form.
Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace Microsoft.Office.Tools

    ''' <summary>What the host hands an add-in: Excel's Application and the task panes.</summary>
    Partial Public MustInherit Class AddInBase
        Public Property Application As Microsoft.Office.Interop.Excel.Application
        Public ReadOnly Property CustomTaskPanes As New CustomTaskPaneCollection()

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        ''' <summary>As the host does when it loads the add-in.</summary>
        Public Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        ''' <summary>As the host does when it unloads the add-in.</summary>
        Public Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub
    End Class

    Partial Public Class CustomTaskPaneCollection
        Implements IEnumerable
        Private ReadOnly mList As New List(Of CustomTaskPane)

        Public Function Add(control As UserControl, title As String) As CustomTaskPane
            Dim p As New CustomTaskPane(Me, control, title)
            mList.Add(p)
            Return p
        End Function

        Public Function Remove(customTaskPane As CustomTaskPane) As Boolean
            customTaskPane.Visible = False
            Return mList.Remove(customTaskPane)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As CustomTaskPane
            Get
                Return mList(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A task pane: its control is shown in a Form of its own while Visible.</summary>
    Partial Public Class CustomTaskPane
        Private ReadOnly mOwner As CustomTaskPaneCollection
        Private mForm As Form

        Friend Sub New(owner As CustomTaskPaneCollection, control As UserControl, title As String)
            mOwner = owner
            Me.Control = control
            Me.Title = title
        End Sub

        Public ReadOnly Property Control As UserControl
        Public ReadOnly Property Title As String
        Public Property DockPosition As Microsoft.Office.Core.MsoCTPDockPosition
        Public Property DockPositionRestrict As Microsoft.Office.Core.MsoCTPDockPositionRestrict
        Public Property Width As Integer
        Public Property Height As Integer

        Public Property Visible As Boolean
            Get
                Return mForm IsNot Nothing AndAlso mForm.Visible
            End Get
            Set(value As Boolean)
                If value Then
                    If mForm Is Nothing Then
                        mForm = New Form() With {.Text = Title, .ShowInTaskbar = False}
                        Control.Dock = DockStyle.Fill
                        mForm.Controls.Add(Control)
                    End If
                    mForm.Show()
                ElseIf mForm IsNot Nothing Then
                    mForm.Hide()
                End If
            End Set
        End Property
    End Class
End Namespace
