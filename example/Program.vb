Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry

''' <summary>The host's part and no more: a Rhino document with one view and a Grasshopper document
''' on its canvas in one window, the plug-in's components in a default scene, and the idle loop.</summary>
Module Program
    <STAThread>
    Sub Main(args As String())
        Application.EnableVisualStyles()
        Dim info As New GHConstrainsInfo()
        Dim form As New Form With {.Text = info.Name & " — " & info.Description, .Size = New Size(1400, 800)}
        Dim rhinoDoc As New RhinoDoc()
        Dim view As New RhinoView(rhinoDoc) With {.Dock = DockStyle.Fill}
        view.ActiveViewport.ViewCenter = New Point3d(10, 1, 0)
        view.ActiveViewport.PixelsPerUnit = 25
        Dim canvas As New GH_Canvas With {.Dock = DockStyle.Fill}
        Dim split As New SplitContainer With {.Dock = DockStyle.Fill}
        split.Panel1.Controls.Add(canvas)
        split.Panel2.Controls.Add(view)
        form.Controls.Add(split)
        AddHandler form.Shown, Sub() split.SplitterDistance = form.ClientSize.Width \ 2
        Instances.ActiveCanvas = canvas
        Instances.DocumentEditor = form
        RhinoDoc.ActiveDoc = rhinoDoc

        ' A file named on the command line is opened instead of the default scene.
        Dim path As String = If(args.Length > 0, args(0), Nothing)
        Dim doc As GH_Document
        If path IsNot Nothing Then
            doc = GH_DocumentIO.Open(path)
        Else
            doc = New GH_Document()
            DefaultScene(doc)
        End If
        canvas.Document = doc
        doc.NewSolution(False)

        ' Ctrl+S saves (asking for a path the first time); Ctrl+C and Ctrl+V copy and paste the
        ' selected objects on the canvas.
        Dim clip As String = Nothing
        form.KeyPreview = True
        AddHandler form.KeyDown, Sub(sender, e)
                                     If e.Control AndAlso e.KeyCode = Keys.S Then
                                         If path Is Nothing Then
                                             Using dlg As New SaveFileDialog With {.Filter = "Grasshopper stand-in (*.ghx)|*.ghx"}
                                                 If dlg.ShowDialog(form) <> DialogResult.OK Then Return
                                                 path = dlg.FileName
                                             End Using
                                         End If
                                         GH_DocumentIO.Save(doc, path)
                                     ElseIf e.Control AndAlso e.KeyCode = Keys.C AndAlso canvas.Focused Then
                                         clip = GH_DocumentIO.Copy(doc)
                                     ElseIf e.Control AndAlso e.KeyCode = Keys.V AndAlso canvas.Focused AndAlso clip IsNot Nothing Then
                                         GH_DocumentIO.Paste(doc, clip)
                                     End If
                                 End Sub

        ' Rhino raises Idle again and again while nothing happens; a timer tick comes only when
        ' the window's message queue is empty.
        Dim idle As New Timer With {.Interval = 40}
        AddHandler idle.Tick, Sub() RhinoApp.RaiseIdle()
        idle.Start()
        Application.Run(form)
    End Sub

    Private Sub DefaultScene(doc As GH_Document)
        For Each x In {0, 10}
            Dim link As New ConstraintLinkComp()
            link.Attributes.Pivot = New PointF(40 + x * 30, 60)
            CType(link.Params.Input(0), Param_Geometry).SetPersistentData(Brep.CreateFromBox(New BoundingBox(New Point3d(x, 0, 0), New Point3d(x + 10, 2, 2))))
            doc.AddObject(link, False)
        Next
        Dim node As New ConstraintNodeComp()
        node.Attributes.Pivot = New PointF(190, 220)
        CType(node.Params.Input(0), Param_Plane).SetPersistentData(New Plane(New Point3d(10, 1, 1), Vector3d.XAxis, Vector3d.YAxis))
        doc.AddObject(node, False)
        Dim slider As New GH_NumberSlider()
        slider.Slider.Maximum = 360
        slider.Slider.DecimalPlaces = 1
        slider.Attributes.Pivot = New PointF(130, 380)
        doc.AddObject(slider, False)
        ' Parameters on their own, to wire into a Node's inputs: a path, True, a tick step, limits in degrees.
        Dim crv As New Param_Curve(), bool As New Param_Boolean(), num As New Param_Number(), dom As New Param_Interval()
        crv.SetPersistentData(New PolylineCurve({New Point3d(10, 1, 1), New Point3d(16, 1, 1), New Point3d(16, 7, 1)}))
        bool.SetPersistentData(True)
        num.SetPersistentData(15.0)
        dom.SetPersistentData(New Interval(-45, 90))
        Dim y = 60
        For Each p As GH_DocumentObject In {crv, bool, num, dom}
            p.Attributes.Pivot = New PointF(540, y)
            doc.AddObject(p, False)
            y += 50
        Next
    End Sub
End Module
