' Remembers where each window sat and which managed windows were open, so both can be brought back
' in a later session. Add applies a form's stored geometry from the Geometry settings as it opens,
' and Remove writes it back as it closes; for ManagedForm windows they also maintain the shared
' list of open context names. When Active is set, Save replaces the WorkArea settings with that
' list, and Restore later reads those names back and invokes the menu callback registered under
' each. All state is shared and the private constructor creates both collections, so Instance must
' be touched before RegisterCallback or Add are used.
Imports ViewX
Imports System.Collections.Specialized

Namespace IDEP.Screens
Public Class WorkArea : Implements IWorkArea, IDisposable
    ''' <summary>
    ''' Context names of the ManagedForm windows currently open, in the order they were added; Save
    ''' writes them out.
    ''' </summary>
    Private Shared _formNames As StringCollection
    ''' <summary>
    ''' Menu handlers keyed by context name and compared without regard to case, so "Main" and
    ''' "MAIN" refer to one entry.
    ''' </summary>
    Private Shared _callbacks As Hashtable
    ''' <summary>
    ''' Gates both Save and Restore; while False neither of them touches the WorkArea settings.
    ''' </summary>
    Private Shared _active As Boolean
    Private Shared _singleton As WorkArea
    Private Const GeometryKey As String = "Geometry"
    Private Const WorkAreaKey As String = "WorkArea"

    ''' <summary>
    ''' Private so callers go through Instance; each construction replaces the shared collections,
    ''' dropping any earlier names and callbacks.
    ''' </summary>
    Private Sub New()
        MyBase.New()
        _formNames = New StringCollection()
        _callbacks = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If _formNames IsNot Nothing Then
                _formNames.Clear()
                _formNames = Nothing
            End If
            If _callbacks IsNot Nothing Then
                _callbacks.Clear()
                _callbacks = Nothing
            End If
            ' Clearing the singleton lets a later Instance call build a fresh object with new
            ' collections.
            _singleton = Nothing
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Shared ReadOnly Property Instance() As WorkArea
        Get
            If _singleton Is Nothing Then
                _singleton = New WorkArea()
            End If
            Return (_singleton)
        End Get
    End Property

    Public Shared Property Active() As Boolean
        Get
            Return _active
        End Get
        Set(ByVal value As Boolean)
            _active = value
        End Set
    End Property

    Public Sub Add(ByVal form As System.Windows.Forms.Form) Implements IWorkArea.Add
        If form Is Nothing Then
            Return
        End If

        Dim name As String
        Dim mode As RestoreKind

        Dim frm As ManagedForm = TryCast(form, ManagedForm)
        If frm IsNot Nothing Then
            name = frm.ContextName
            mode = frm.RestoreMode
            ' The name is recorded even when RestoreMode is None, so such a form still takes part
            ' in Save.
            If Not _formNames.Contains(name) Then
                _formNames.Add(name)
            End If
        Else
            ' Plain forms always get full size-and-location restore, keyed by their Name.
            mode = RestoreKind.SizeAndLocation
            name = form.Name
        End If

        If mode = RestoreKind.None Then
            If form.IsMdiChild Then
                Manager.PositionMdiChild(form)
            End If
            Return
        End If

        If name Is Nothing Then Return

        Dim geometry As New Configuration.UserSettings(GeometryKey, True, True)
        Dim s As String = geometry.GetString(name)
        If s Is Nothing Then
            Return
        End If
        Dim g As New Gui.Geometry(s)
        If Not g.IsValid Then
            Return
        End If

        ' Example: mode Size on an MDI child skips the stored location, lets Manager position the
        ' form, then restores only ClientSize.
        If mode = RestoreKind.Location OrElse mode = RestoreKind.SizeAndLocation Then
            form.Location = g.Location
        ElseIf form.IsMdiChild Then
            Manager.PositionMdiChild(form)
        End If

        If mode = RestoreKind.Size OrElse mode = RestoreKind.SizeAndLocation Then
            form.ClientSize = g.Size
        End If

        ' Window state is applied in every mode that reaches this point, after the bounds have
        ' been set.
        If form.WindowState <> g.WindowState Then
            form.WindowState = g.WindowState
        End If
    End Sub

    Public Sub Remove(ByVal form As System.Windows.Forms.Form) Implements IWorkArea.Remove
        If form Is Nothing Then
            Return
        End If

        Dim name As String
        Dim mode As RestoreKind
        Dim g As Gui.Geometry = Nothing

        Dim frm As ManagedForm = TryCast(form, ManagedForm)
        If frm IsNot Nothing Then
            name = frm.ContextName
            mode = frm.RestoreMode
            If _formNames.Contains(name) Then
                _formNames.Remove(name)
            End If
            ' ManagedForm windows that are not Normal keep the bounds saved last time, if any, and
            ' store their current state with them.
            Dim saved As String = Nothing
            If form.WindowState <> FormWindowState.Normal Then saved = New Configuration.UserSettings(GeometryKey, True, True).GetString(name)
            If saved IsNot Nothing Then
                g = New Gui.Geometry(saved)
                g.WindowState = form.WindowState
            Else
                g = New Gui.Geometry(form.Location, form.ClientSize, form.WindowState)
            End If
        Else
            name = form.Name
            ' A plain form that is minimised or maximised is saved only if it implements
            ' IManagedForm; otherwise g stays Nothing and nothing is written.
            mode = RestoreKind.SizeAndLocation
            If form.WindowState <> FormWindowState.Normal Then
                Dim managed As IManagedForm = TryCast(form, IManagedForm)
                If managed IsNot Nothing Then
                    g = managed.Geometry
                End If
            Else
                g = New Gui.Geometry(form.Location, form.ClientSize, form.WindowState)
            End If
        End If

        ' Mode None, a missing name or unusable geometry leaves the stored value as it was.
        If mode = RestoreKind.None OrElse name Is Nothing OrElse g Is Nothing OrElse Not g.IsValid Then
            Return
        End If

        Dim geometry As New Configuration.UserSettings(GeometryKey, True, True)
        geometry.Save(name, g.ToString())
    End Sub

    Public Shared Sub Save()
        If _active Then
            Dim settings As New Configuration.UserSettings(WorkAreaKey, True, True)
            ' Deleting first means only names still listed are written, so forms taken off the
            ' list by Remove drop out of the next Restore.
            settings.Delete()
            If _formNames IsNot Nothing Then
                Dim e As StringEnumerator = _formNames.GetEnumerator()
                Do While e.MoveNext()
                    Dim name As String = e.Current
                    settings.Save(name)
                Loop
            End If
        End If
    End Sub

    ''' <summary>
    ''' The first registration wins: a later callback under the same name, in any letter case, is
    ''' ignored.
    ''' </summary>
    Public Shared Sub RegisterCallback(ByVal name As String, ByVal callback As MenuHandling.EventHandler)
        If Not _callbacks.Contains(name) Then
            _callbacks.Add(name, callback)
        End If
    End Sub

    Public Shared Function Restore() As Boolean
        If Not _active Then
            Return (False)
        End If
        ' With no callbacks no stored name can be acted on, so this returns False early.
        If _callbacks Is Nothing OrElse _callbacks.Count = 0 Then
            Return (False)
        End If

        Dim restored As Boolean

        Dim settings As New Configuration.UserSettings(WorkAreaKey, True, True)

        Dim names() As String = settings.GetValueNames()
        If names IsNot Nothing Then
            For Each name As String In names
                If _callbacks.Contains(name) Then
                    ' Only stored names that have a registered callback are reopened, and the rest
                    ' are skipped; each callback receives Nothing.
                    CType(_callbacks(name), MenuHandling.EventHandler).Invoke(Nothing)
                    restored = True
                End If
            Next
        End If

        Return restored
    End Function

    ''' <summary>
    ''' Empties the in-memory list only; the WorkArea settings stay as they are until the next Save.
    ''' </summary>
    Public Shared Sub Reset()
        If _formNames IsNot Nothing Then
            _formNames.Clear()
        End If
    End Sub
End Class

End Namespace
