Imports DrawingReferences

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A temporary folder of drawings, written in the host stand-in's formats.</summary>
Friend NotInheritable Class Folder
    Implements IDisposable

    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "refs-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path)
    End Sub

    Public Function File(name As String, Optional text As String = "") As String
        Dim full As String = IO.Path.Combine(Path, name)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(full))
        IO.File.WriteAllText(full, text)
        Return full
    End Function

    Public Function Save(name As String, content As XElement) As String
        Return File(name, content.ToString())
    End Function

    Public Function Read(name As String) As XElement
        Return XElement.Load(IO.Path.Combine(Path, name))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Path, True)
    End Sub
End Class

Friend Module Ui
    ''' <summary>
    ''' Runs the action. Each form that it shows is handed once to answer, from a timer that ticks
    ''' while the action's dialogs wait; message boxes are closed and their texts returned.
    ''' </summary>
    Public Function Answering(action As Action, Optional answer As Action(Of Form) = Nothing) As List(Of String)
        Dim seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)())
        Dim messages As New List(Of String)
        Using timer As New Timer With {.Interval = 1}
            AddHandler timer.Tick,
                Sub()
                    For Each form In Application.OpenForms.Cast(Of Form)().ToList()
                        If Not form.Visible OrElse Not seen.Add(form) Then Continue For
                        Dim text As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                        If text IsNot Nothing Then
                            messages.Add(CStr(text.GetValue(form)))
                            form.Close()
                        ElseIf answer IsNot Nothing Then
                            answer(form)
                        End If
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return messages
    End Function

    Private Declare Function XOpenDisplay Lib "libX11" (name As IntPtr) As IntPtr
    Private Declare Function XSetInputFocus Lib "libX11" (display As IntPtr, window As IntPtr, revertTo As Integer, time As IntPtr) As Integer
    Private Declare Function XCloseDisplay Lib "libX11" (display As IntPtr) As Integer

    ''' <summary>Gives the form the X input focus, as a click into it does; it is then the active form.</summary>
    Public Sub Focus(form As Form)
        Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
        XSetInputFocus(display, form.Handle, 2, IntPtr.Zero)
        XCloseDisplay(display)
    End Sub

    Public Function Find(Of T As Control)(parent As Control) As IEnumerable(Of T)
        Return parent.Controls.OfType(Of T)().Concat(parent.Controls.Cast(Of Control)().SelectMany(Function(c) Find(Of T)(c)))
    End Function

    ''' <summary>The dialog on the files, shown, as the command makes it.</summary>
    Public Function Dialog(ParamArray files As String()) As DrawingReferenceForm
        Dim form As New DrawingReferenceForm()
        form.LoadDrawings(files.Select(Function(p) If(p.EndsWith(".dxe"), New ReferenceRepairer(p, False), New ReferenceRepairer(p))).ToList())
        form.Show()
        Return form
    End Function

    ''' <summary>The path rows: every row but the filter row.</summary>
    Public Function PathRows(form As DrawingReferenceForm) As List(Of DataGridViewRow)
        Return form.FilePathsGrid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.Tag IsNot Nothing).ToList()
    End Function

    Public Function PathRow(form As DrawingReferenceForm, name As String) As DataGridViewRow
        Return PathRows(form).Single(Function(r) CStr(r.Cells(form.ObjectNameColumn.Index).Value) = name)
    End Function

    Public Sub SelectRows(form As DrawingReferenceForm, ParamArray names As String())
        form.MainTabs.SelectedIndex = form.FilePathsTab.TabIndex
        form.FilePathsGrid.ClearSelection()
        For Each name In names
            PathRow(form, name).Cells(form.ExistingPathColumn.Index).Selected = True
        Next
    End Sub

    ''' <summary>Types the text into the cell, as the user does.</summary>
    Public Sub TypeInto(cell As DataGridViewCell, text As String)
        Dim grid As DataGridView = cell.DataGridView
        grid.CurrentCell = cell
        grid.BeginEdit(True)
        grid.EditingControl.Text = text
        grid.EndEdit()
    End Sub

    ''' <summary>The drawing's xref, image and underlay elements of the given kind, by name.</summary>
    Public Function Element(drawing As XElement, kind As String, name As String) As XElement
        Return drawing.Elements(kind).SingleOrDefault(Function(e) e.@name = name)
    End Function
End Module
