' Wraps an AuroraMap for binding, exposing its map name, width and height as Name, MapWidth and
' MapHeight and raising PropertyChanged under those names. The Template setter swaps the wrapped
' map. It detaches this object's handlers from the old template and its Map, announces all four
' properties, then attaches handlers to the new ones. The two private handlers translate change
' notifications from the template or its Map into the view model's own property names. Dispose
' removes the same handlers, so it should be called once the view model is no longer in use.
Imports System.ComponentModel
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

Public Class AuroraMapViewModel
    Implements INotifyPropertyChanged
    Implements System.IDisposable
    ''' <summary>
    ''' Backing field written only by the Template setter, so attaching and detaching handlers
    ''' always stays paired with it.
    ''' </summary>
    Private _auroraMapTemplate As AuroraMap

    Friend Property Template As AuroraMap
        Get
            Return _auroraMapTemplate
        End Get
        Set(value As AuroraMap)
            ' Handlers are removed from the old template and its Map before the field changes;
            ' otherwise the old objects would keep calling into this view model and keep it
            ' reachable.
            If _auroraMapTemplate IsNot Nothing Then
                If (_auroraMapTemplate.Map IsNot Nothing) Then
                    ' Map is cast to UniqueBase to reach its PropertyChanged event; the same cast
                    ' is used when attaching and in Dispose so that removal matches the handler
                    ' that was added.
                    RemoveHandler (CType(_auroraMapTemplate.Map, UniqueBase)).PropertyChanged, AddressOf Me.mapTemplatePropertyChanged
                End If
                RemoveHandler _auroraMapTemplate.PropertyChanged, AddressOf Me.templatePropertyChanged
            End If
            _auroraMapTemplate = value
            ' All four notifications are raised even when value is Nothing, so bindings re-read
            ' and fall back to the empty name and zero sizes.
            RaiseEvent PropertyChanged(Me, TemplatePropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, NamePropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, MapHeightPropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, MapWidthPropertyChangedEventArgs)

            If value IsNot Nothing Then
                If (value.Map IsNot Nothing) Then
                    ' _auroraMapTemplate already equals value here, so this attaches to the new
                    ' template's Map.
                    AddHandler (CType(_auroraMapTemplate.Map, UniqueBase)).PropertyChanged, AddressOf Me.mapTemplatePropertyChanged
                End If
                AddHandler _auroraMapTemplate.PropertyChanged, AddressOf Me.templatePropertyChanged
            End If
        End Set
    End Property

    Public Property Name As String
        Get
            ' Returns an empty string when either the template or its Map is missing, so bindings
            ' never receive Nothing.
            Return If(Template Is Nothing OrElse Template.Map Is Nothing, String.Empty, Template.Map.Name)
        End Get
        Set(value As String)
            If Template IsNot Nothing Then
                ' The rename goes through the template, and Name is raised here directly, in
                ' addition to any Name notification the handlers forward from the template or map.
                Template.ChangeMapTemplateName(value)
                RaiseEvent PropertyChanged(Me, NamePropertyChangedEventArgs)
            End If
        End Set
    End Property

    Private Sub mapTemplatePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' NameOf yields only the last identifier, so these compare against "Name", "TemplateName",
        ' "Width" and "Height". Example: the map raising "Width" makes this view model raise
        ' "MapWidth".
        If e.PropertyName = NameOf(Template.Map.Name) OrElse e.PropertyName = NameOf(Template.TemplateName) Then
            RaiseEvent PropertyChanged(Me, NamePropertyChangedEventArgs)
        ElseIf e.PropertyName = NameOf(Template.Map.Width) Then
            RaiseEvent PropertyChanged(Me, MapWidthPropertyChangedEventArgs)
        ElseIf e.PropertyName = NameOf(Template.Map.Height) Then
            RaiseEvent PropertyChanged(Me, MapHeightPropertyChangedEventArgs)
        End If
    End Sub

    Private Sub templatePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = NameOf(Template.TemplateName) Then
            RaiseEvent PropertyChanged(Me, NamePropertyChangedEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' These shared argument instances are reused for every raise, and their strings must match the
    ''' property names that bindings use.
    ''' </summary>
    Protected Shared ReadOnly MapHeightPropertyChangedEventArgs As New PropertyChangedEventArgs("MapHeight")
    Protected Shared ReadOnly MapWidthPropertyChangedEventArgs As New PropertyChangedEventArgs("MapWidth")
    Protected Shared ReadOnly NamePropertyChangedEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly TemplatePropertyChangedEventArgs As New PropertyChangedEventArgs("Template")

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The map is set through the Template setter, so the handlers on it and its map are attached
    ''' from the start.
    ''' </summary>
    Public Sub New(ByVal map As AuroraMap)
        Me.Template = map
    End Sub

    Public Property MapHeight As Double
        Get
            ' Reads as zero when Template is Nothing.
            Return If(Me.Template Is Nothing, 0.0, Me.Template.MapHeight)
        End Get
        Set(ByVal value As Double)
            ' The setter does nothing without a template, so a write while Template is Nothing is
            ' dropped and the getter keeps returning 0.0.
            If (Not (Me.Template) Is Nothing) AndAlso TypeOf Me.Template Is AuroraMap Then
                Me.Template.ChangeHeight(value)
                RaiseEvent PropertyChanged(Me, MapHeightPropertyChangedEventArgs)
            End If
        End Set
    End Property

    Public Property MapWidth As Double
        Get
            Return If(Me.Template Is Nothing, 0.0, Me.Template.MapWidth)
        End Get
        Set(ByVal value As Double)
            If (Not (Me.Template) Is Nothing) AndAlso TypeOf Me.Template Is AuroraMap Then
                Me.Template.ChangeWidth(value)
                RaiseEvent PropertyChanged(Me, MapWidthPropertyChangedEventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Detaches from the current template and its map. Nothing is done when _auroraMapTemplate is
    ''' Nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Removes the same two handlers the Template setter attached; the field is left as is, so
        ' the getters still read the old template.
        If disposing AndAlso _auroraMapTemplate IsNot Nothing Then
            If (_auroraMapTemplate.Map IsNot Nothing) Then
                RemoveHandler (CType(_auroraMapTemplate.Map, UniqueBase)).PropertyChanged, AddressOf Me.mapTemplatePropertyChanged
            End If
            RemoveHandler _auroraMapTemplate.PropertyChanged, AddressOf Me.templatePropertyChanged
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.Collect()
    End Sub
End Class
