' Stand-in for the host (Rhino), which does not exist on Linux: the document, its views, the
' application's idle event, mouse callbacks and display conduits.
Imports System.Drawing
Imports Rhino.Display

Namespace Rhino
    Public Class DocumentEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As RhinoDoc
        Public Sub New(doc As RhinoDoc)
            Document = doc
        End Sub
    End Class

    Public Class RhinoDoc
        Private Shared _active As RhinoDoc
        Friend ReadOnly ViewList As New List(Of RhinoView)

        Public Property ModelAbsoluteTolerance As Double = 0.001

        Public Shared Event ActiveDocumentChanged As EventHandler(Of DocumentEventArgs)

        ''' <summary>The active document; the host sets it when a document gets the focus.</summary>
        Public Shared Property ActiveDoc As RhinoDoc
            Get
                Return _active
            End Get
            Set(value As RhinoDoc)
                If ReferenceEquals(_active, value) Then Return
                _active = value
                RaiseEvent ActiveDocumentChanged(Nothing, New DocumentEventArgs(value))
            End Set
        End Property

        Public ReadOnly Property Views As ViewTable
            Get
                Return New ViewTable(Me)
            End Get
        End Property
    End Class

    Public Class ViewTable
        Implements IEnumerable(Of RhinoView)
        Private ReadOnly _doc As RhinoDoc
        Friend Sub New(doc As RhinoDoc)
            _doc = doc
        End Sub
        Public ReadOnly Property ActiveView As RhinoView
            Get
                ' This stub returns the first view in the list, or Nothing when there is none,
                ' unlike Rhino, which returns the view that currently has the focus.
                Return _doc.ViewList.FirstOrDefault()
            End Get
        End Property
        Public Sub Redraw()
            For Each v In _doc.ViewList.ToArray()
                v.Redraw()
            Next
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of RhinoView) Implements IEnumerable(Of RhinoView).GetEnumerator
            Return _doc.ViewList.ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class RhinoApp
        Public Shared Event Idle As EventHandler

        ''' <summary>Host side: the application went idle. Scheduled solutions run first.</summary>
        Public Shared Sub RaiseIdle()
            Grasshopper.Kernel.GH_Document.RunScheduledSolutions()
            RaiseEvent Idle(Nothing, EventArgs.Empty)
        End Sub
    End Class
End Namespace

Namespace Rhino.UI
    Public Class MouseCallbackEventArgs
        Inherits EventArgs
        Public ReadOnly Property View As RhinoView
        Public ReadOnly Property Button As System.Windows.Forms.MouseButtons
        Public ReadOnly Property ViewportPoint As System.Drawing.Point
        Public Property Cancel As Boolean
        Public Sub New(view As RhinoView, button As System.Windows.Forms.MouseButtons, viewportPoint As System.Drawing.Point)
            Me.View = view : Me.Button = button : Me.ViewportPoint = viewportPoint
        End Sub
    End Class

    ''' <summary>Receives the mouse events of every view while Enabled.</summary>
    Public MustInherit Class MouseCallback
        Friend Shared ReadOnly Active As New List(Of MouseCallback)
        Private _enabled As Boolean

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
                Active.Remove(Me)
                If value Then Active.Add(Me)
            End Set
        End Property

        Protected Overridable Sub OnMouseDown(e As MouseCallbackEventArgs)
        End Sub
        Protected Overridable Sub OnMouseMove(e As MouseCallbackEventArgs)
        End Sub
        Protected Overridable Sub OnMouseUp(e As MouseCallbackEventArgs)
        End Sub

        ''' <summary>Hands one view mouse event to every enabled callback; True if one cancelled it.</summary>
        Friend Shared Function Dispatch(kind As Integer, e As MouseCallbackEventArgs) As Boolean
            For Each cb In Active.ToArray()
                Select Case kind
                    Case 0 : cb.OnMouseDown(e)
                    Case 1 : cb.OnMouseMove(e)
                    Case Else : cb.OnMouseUp(e)
                End Select
            Next
            Return e.Cancel
        End Function
    End Class

    Public NotInheritable Class MouseCursor
        ''' <summary>The cursor's screen position.</summary>
        Public Shared ReadOnly Property Location As Rhino.Geometry.Point2d
            Get
                Dim p = System.Windows.Forms.Control.MousePosition
                Return New Rhino.Geometry.Point2d(p.X, p.Y)
            End Get
        End Property
    End Class

    ''' <summary>The host's main window as the plug-in sees it: its pixel scale.</summary>
    Public Class RhinoMainWindow
        Public ReadOnly Property LogicalPixelSize As Single
            Get
                Using g = Graphics.FromHwnd(IntPtr.Zero)
                    Return g.DpiX / 96.0F
                End Using
            End Get
        End Property
    End Class

    Public NotInheritable Class RhinoEtoApp
        Public Shared ReadOnly Property MainWindow As New RhinoMainWindow
    End Class
End Namespace
