' Card templates are stored as DataRows: each template caches its type and loads its site list
' only when first needed, and that list decides where the template is available and whether it
' counts as global. Save writes the template row and its sites in one database transaction, then
' accepts the changes and reloads both from the database. CardTemplateList fills itself from the
' DAL and follows the DAL's TemplateAdded and TemplateDeleted events so that it matches the stored
' templates.
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports Valvivio.Extensions
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Data
Imports Newtonsoft.Json
Imports System.Runtime.CompilerServices
Imports Telerik.Reporting

Partial Public Class CardTemplate
    Inherits Template

    ''' <summary>
    ''' Copy of the CardTemplateType column, kept in step by the setter, the row constructor and
    ''' ReadTypeFromRow.
    ''' </summary>
    Private _type As Enums.CardTemplateType
    ''' <summary>
    ''' Stays Nothing until AssignedSites is first read, so members that test it for Nothing can
    ''' skip the site list when it has not been loaded.
    ''' </summary>
    Private _assignedSites As CardTemplateSiteList

    ''' <summary>
    ''' These shared instances are reused on every raise, and each string must match a public
    ''' property name so that bindings refresh.
    ''' </summary>
    Protected Shared Shadows ReadOnly AdjustLongNameSizesChangedEventArgs As New PropertyChangedEventArgs("ResizeDynamicContentToFit")
    Protected Shared Shadows ReadOnly CardTemplateTypeChangedEventArgs As New PropertyChangedEventArgs("CardTemplateType")
    Protected Shared Shadows ReadOnly IsGloballyAccessibleChangedEventArgs As New PropertyChangedEventArgs("IsGloballyAccessible")

    Public Property CardTemplateType As Enums.CardTemplateType
        Get
            Return _type
        End Get
        Set
            _type = Value
            _row.Item("CardTemplateType") = Value
            OnPropertyChanged(CardTemplateTypeChangedEventArgs)
        End Set
    End Property

    Public Property ResizeDynamicContentToFit As Boolean
        Get
            ' A DBNull column reads as False.
            Return Not IsDBNull(_row.Item("ResizeDynamicContentToFit")) AndAlso DirectCast(_row.Item("ResizeDynamicContentToFit"), Boolean)
        End Get
        Set(value As Boolean)
            _row.Item("ResizeDynamicContentToFit") = value
            OnPropertyChanged(AdjustLongNameSizesChangedEventArgs)
        End Set
    End Property


    Public ReadOnly Property IsGloballyAccessible() As Boolean
        Get
            ' When the sites are loaded, an empty list means global and otherwise the DAL decides
            ' by ID; when they are not loaded, the database is asked directly.
            If _assignedSites IsNot Nothing Then
                If _assignedSites.Count = 0 Then
                    Return True
                ElseIf DAL.JoinSiteCardTemplates.IsGloballyAccessible(ID) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return DAL.JoinSiteCardTemplates.IsGloballyAccessibleDB(ID)
            End If
        End Get
    End Property

    ''' <summary>
    ''' A template with no assigned sites is available to every credential; otherwise the credential
    ''' needs settings for at least one assigned site. Reading AssignedSites here loads the list if
    ''' needed.
    ''' </summary>
    Public Function IsAvailableForCardPrinting(credential As Credential) As Boolean
        Dim found As Boolean = False

        If AssignedSites.Count = 0 Then
            Return True
        Else
            For Each site In AssignedSites
                If credential.HasSettingsForSite(site) Then
                    found = True
                    Exit For
                End If
            Next

            Return found
        End If
    End Function

    ''' <summary>
    ''' Same rule, matched with List.Contains: assigned {A, B} and sites {B} gives True, and no
    ''' assigned sites gives True even for an empty list.
    ''' </summary>
    Public Function IsAvailableForCardPrinting(sites As List(Of Site)) As Boolean
        Dim found As Boolean = False

        If AssignedSites.Count = 0 Then
            Return True
        Else
            For Each site In AssignedSites
                If sites.Contains(site) Then
                    found = True
                    Exit For
                End If
            Next

            Return found
        End If
    End Function

    Public ReadOnly Property AssignedSites As CardTemplateSiteList
        Get
            ' The handler is attached only when the list is created, so it is never added twice.
            If _assignedSites Is Nothing Then
                _assignedSites = New CardTemplateSiteList(Me)
                AddHandler _assignedSites.CollectionChanged, AddressOf AssignedSites_CollectionChanged
            End If

            Return _assignedSites
        End Get
    End Property

    ''' <summary>
    ''' Adding or removing a site can change IsGloballyAccessible, so listeners are told to read it
    ''' again.
    ''' </summary>
    Private Sub AssignedSites_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        OnPropertyChanged(IsGloballyAccessibleChangedEventArgs)
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()

        If _assignedSites IsNot Nothing Then
            _assignedSites.AcceptChanges()
        End If

        RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' The base restores the row first, so ReadTypeFromRow picks up the restored type.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        ReadTypeFromRow()

        If _assignedSites IsNot Nothing Then
            _assignedSites.RejectChanges()
        End If

        RaisePropertyChangedEvents()
    End Sub

    Private Sub ReadTypeFromRow()
        ' For detached or deleted rows the cached _type keeps its last value.
        If _row.RowState <> DataRowState.Detached AndAlso _row.RowState <> DataRowState.Deleted Then
            _type = DirectCast(_row.Item("CardTemplateType"), Enums.CardTemplateType)
        End If
    End Sub

#Region "ctors"

    Protected Friend Sub New(row As DataRow)
        MyBase.New(row)
        ' No row-state check here, so the row must hold a CardTemplateType value.
        _type = DirectCast(_row.Item("CardTemplateType"), Enums.CardTemplateType)
    End Sub

    Public Sub New()
        MyBase.New(DAL.Template.Create)

        ' New templates start as Global, with a default size of 3.375 wide by 2.125 high.
        CardTemplateType = Enums.CardTemplateType.Global
        Height = 2.125
        Width = 3.375
        ' With 4 global templates loaded, the new name ends in "# 5".
        Name = $"{Utils.GetResource("CardTemplate")} # {ApplicationSettings.GlobalCardTemplates.Count + 1}"
        _row.Item("ResizeDynamicContentToFit") = True
    End Sub

#End Region

    Public Overloads Sub Save()
        ' Only principals in the Edit-CardTemplates role may save.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-CardTemplates") Then Throw New Security.SecurityException


        Dim success As Boolean = False

        ' While the database is marked unreachable, Save returns without writing anything or
        ' raising an error.
        If DAL.DbExtensions.DatabaseState.CanConnect Then


            Try

                Using connection As System.Data.Common.DbConnection = DAL.Common.GetNewConnection()
                    connection.Open()

                    Using transaction As System.Data.Common.DbTransaction = connection.BeginTransaction()
                        Try
                            ' The template row and its sites share this transaction, so either
                            ' both are stored or neither is.
                            Save(transaction)

                            If _assignedSites IsNot Nothing Then
                                _assignedSites.Save(transaction)
                            End If

                            transaction.Commit()

                            success = True

                        Catch ex As DBConcurrencyException
                            transaction.Rollback()
                            Throw New ValvivioConcurrencyException

                        Catch ex As Exception
                            ErrorManagement.LogError($"{ex.ToString()}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            transaction.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using

            Catch sqlEx As SqlClient.SqlException
                ErrorManagement.LogError(sqlEx.ToString())
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try


            'accept changes in sub properties and reload from db
            If success Then
                ' Accepting before the reload means Refresh(False) has no pending edits left to
                ' discard.
                MyBase.AcceptChanges()

                If _assignedSites IsNot Nothing Then
                    _assignedSites.AcceptChanges()
                End If

                Refresh(False)

                If _assignedSites IsNot Nothing Then
                    _assignedSites.Refresh(False)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' After the base reloads the row, the cached type is read again; the sites are refreshed only
    ''' if they have been loaded.
    ''' </summary>
    Public Overrides Sub Refresh(Optional keepChanges As Boolean = False)
        MyBase.Refresh(keepChanges)
        ReadTypeFromRow()

        If _assignedSites IsNot Nothing Then
            AssignedSites.Refresh(keepChanges)
        End If
    End Sub

End Class

Public Class CardTemplateList
    Inherits Valvivio.HelperClasses.MTObservableCollection(Of CardTemplate)


    Public Sub New()
        ' Each list subscribes to the shared DAL events, so every instance follows adds and
        ' deletes.
        MyBase.New(DAL.Template.GetCommonCardTemplates)

        AddHandler DAL.Template.TemplateAdded, AddressOf TemplateAdded
        AddHandler DAL.Template.TemplateDeleted, AddressOf TemplateRemoved
    End Sub

    ''' <summary>
    ''' Needs the Delete-CardTemplates role. An item in the list is deleted and removed, and an
    ''' unsaved new item not in the list is rolled back; any other item returns False.
    ''' </summary>
    Public Function Delete(item As CardTemplate) As Boolean
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-CardTemplates") Then Throw New Security.SecurityException

        Dim index As Integer = Items.IndexOf(item)

        If index >= 0 Then
            item.Delete()
            Remove(item)

            Return True
        ElseIf item.IsNew Then
            item.RejectChanges()

            Return True
        Else
            Return False
        End If
    End Function


    Public Shadows Sub Refresh(Optional keepChanges As Boolean = False)
        ' The old items are copied and the max row version is read before Populate, so every item
        ' present before the reload is checked against that version.
        Dim oldItems As List(Of CardTemplate) = Items.ToList()
        Dim maxVersion As Long = DAL.Template.GetMaxRowVersion()

        DAL.Template.Populate(Guid.Empty, GetType(CardTemplate), keepChanges)

        For Each item As CardTemplate In oldItems
            item.RefreshImages()
            item.CheckForChanges(maxVersion)
        Next
    End Sub

    Private Sub TemplateRemoved(templateID As Guid, templateType As Type)
        ' The Is test on Type matches only CardTemplate itself, so events for any other template
        ' type are ignored.
        If templateType IsNot Nothing AndAlso templateType Is GetType(CardTemplate) Then
            Dim item As CardTemplate = Nothing

            item = Items.FirstOrDefault(Function(x) Object.Equals(x.ID, templateID))

            If item IsNot Nothing Then
                Remove(item)
            End If
        End If
    End Sub


    Private Sub TemplateAdded(templateDetails As DataRow, templateType As Type)
        ' The ID check stops a template already in the list from being added a second time.
        If templateType IsNot Nothing AndAlso templateType Is GetType(CardTemplate) AndAlso Items.FirstOrDefault(Function(x) Object.Equals(x.ID, templateDetails.Item("ID"))) Is Nothing Then
            Dim template As New CardTemplate(templateDetails)

            Add(template)
        End If
    End Sub

End Class
