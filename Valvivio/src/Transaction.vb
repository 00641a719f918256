' Wraps one stored transaction row, held by the base class as a DataRow, and exposes its columns
' as bindable properties. Names, settings and display choices are looked up lazily and cached in
' fields. Settings are found through a DAL lookup of a settings ID, then matched against the
' current principal's site list. Colour, Sound, Priority, VideoAction and MapAction all read those
' settings and test time zones against the site holiday that falls on the transaction's date. Save
' writes the response and the row in one database transaction, and accepts changes only after the
' commit succeeds.
Imports System.Data.SqlClient
Imports Valvivio.Enums
Imports Valvivio.DAL.Common
Imports System.ComponentModel
Imports Valvivio.Enums.Signals
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.Enums.AccessType

Public Class Transaction
   Inherits Base
   Implements INotifyPropertyChanged

#Region " For Data Binding "
   ''' <summary>
   ''' Shared, reused event-argument instances, so raising a notification allocates nothing per
   ''' call.
   ''' </summary>
   Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
   Protected Shared ReadOnly StatusEventArgs As New PropertyChangedEventArgs("Status")
   Protected Shared ReadOnly ColourEventArgs As New PropertyChangedEventArgs("Colour")
   Protected Shared ReadOnly SoundEventArgs As New PropertyChangedEventArgs("Sound")
   Protected Shared ReadOnly PriorityNumberEventArgs As New PropertyChangedEventArgs("PriorityNumber")

   Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

   ''' <summary>
   ''' Lazily filled caches; Nothing means not yet resolved, so a lookup that yields Nothing is
   ''' tried again on the next read.
   ''' </summary>
   Private _device As String
   Private _name As String
   Private _panel, _site As String
   Private _type As [Enum]
   Private _person As String
   Private _responseInstruction As ResponseInstruction
   Private _response As TransactionResponse
   Private _videoAction As New List(Of VideoAction)
   Private _mapAction As New List(Of MapAction)
   Private _colour As String
   Private _sound As Sound
   Private _settings As TransactionSettings
   Private _priority As Priority
   ''' <summary>
   ''' -1 marks the number as not yet computed; PriorityNumber replaces it on first read.
   ''' </summary>
   Private _priorityNumber As Int32 = -1

   ''' <summary>
   ''' Validation contexts for the Name and Status members, created once in the constructor.
   ''' </summary>
   Private NameValidationContext As Object
   Private StatusValidationContext As Object

#Region " Properties "
   Public ReadOnly Property [Date] As DateTime
      Get
         ' A deleted DataRow throws when its current values are read, hence the RowState guard
         ' used throughout. The stored value is UTC and is converted before it is returned.
         If Me._row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(Me._row.Item("DateTime")) Then
            Return Utils.ConvertDateFromUTCDate(CType(Me._row.Item("DateTime"), DateTime))
         Else
            Return Nothing
         End If
      End Get
   End Property

   Public ReadOnly Property Device As String
      Get
         If Me._device Is Nothing Then
            ' The Location column wins when present; otherwise the name is resolved from
            ' DeviceType, Panel_ID and AccessType_ID. If neither path applies, Nothing is returned
            ' without caching.
            If Me._row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(Me._row.Item("Location")) Then
               Me._device = CStr(Me._row.Item("Location"))
            ElseIf Me._row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(Me._row.Item("AccessType_ID")) AndAlso Not IsDBNull(Me._row.Item("DeviceType")) AndAlso Not IsDBNull(Me._row.Item("Panel_ID")) Then
               Me._device = Transaction.GetDevice(CType(Me._row.Item("DeviceType"), Integer), CType(Me._row.Item("Panel_ID"), Guid), CType(Me._row.Item("AccessType_ID"), Guid))
            Else
               Return Nothing
            End If
         End If

         Return Me._device
      End Get
   End Property

   Public ReadOnly Property Device_ID As Guid
      Get
         ' The device ID is read from the AccessType_ID column; deleted rows and nulls give
         ' Guid.Empty.
         If Me._row.RowState <> DataRowState.Deleted Then Return CType(If(IsDBNull(Me._row.Item("AccessType_ID")), Guid.Empty, Me._row.Item("AccessType_ID")), Guid) Else Return Guid.Empty
      End Get
   End Property

   <Obsolete()>
   Public ReadOnly Property Name As String
      Get
         Return Nothing
      End Get
   End Property

   Public ReadOnly Property Panel As String
      Get
         If Me._panel Is Nothing AndAlso Me._row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(Me._row.Item("Panel_ID")) Then
            ' When DeviceType is 18, Panel_ID is looked up as a door group rather than a panel.
            If Not IsDBNull(Me._row.Item("DeviceType")) AndAlso Me._row.Item("DeviceType") = 18 Then
               Me._panel = DAL.DoorGroup.GetDoorGroupName(CType(Me._row.Item("Panel_ID"), Guid))
            Else
               Me._panel = DAL.Panel.GetPanelName(CType(Me._row.Item("Panel_ID"), Guid))
            End If
         End If

         Return Me._panel
      End Get
   End Property

   Public ReadOnly Property Panel_ID As Guid
      Get
         ' For a Guid, Nothing is Guid.Empty, which Settings and the other getters compare
         ' against.
         If Me._row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(Me._row.Item("Panel_ID")) Then Return CType(Me._row.Item("Panel_ID"), Guid) Else Return Nothing
      End Get
   End Property

   Public ReadOnly Property Site As String
      Get
         If Me._site Is Nothing AndAlso Me._row.RowState <> DataRowState.Deleted Then Me._site = DAL.Site.GetSiteName(CType(Me._row.Item("Site_ID"), Guid))

         Return Me._site
      End Get
   End Property

   Public ReadOnly Property Site_ID As Guid
      Get
         If Me._row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(Me._row.Item("Site_ID")) Then Return CType(Me._row.Item("Site_ID"), Guid) Else Return Nothing
      End Get
   End Property

   Public ReadOnly Property Category As String
      Get
         ' Category is the raw Type column, while Type below is the display text of the TransType
         ' number.
         Return CStr(If(Me._row.RowState <> DataRowState.Deleted, Me._row.Item("Type"), Nothing))
      End Get
   End Property

   Public ReadOnly Property Type As String
      Get
         If Me._row.RowState <> DataRowState.Deleted Then
            Return Transaction.GetDescription(CType(CType(Me._row.Item("TransType"), TransactionType), TransactionType))
         End If

         Return Nothing
      End Get
   End Property

   Public ReadOnly Property TypeValue As Integer
      Get
         ' On a deleted row this is CInt(Nothing), which is 0.
         Return CInt(If(Me._row.RowState <> DataRowState.Deleted, Me._row.Item("TransType"), Nothing))
      End Get
   End Property

   Public ReadOnly Property Credential_Number As String
      Get
         If Me._row.RowState <> DataRowState.Deleted Then
            If IsDBNull(Me._row.Item("Credential_Number")) Then
               Return Nothing
            ElseIf Me._row.Item("Credential_Number").ToString = "0" Then
               Return Nothing
            Else
               Return CType(Me._row.Item("Credential_Number"), String)
            End If
         Else
            Return Nothing
         End If
      End Get
   End Property

   Public ReadOnly Property Credential_ID As Guid
      Get
         If Me._row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(Me._row.Item("Credential_ID")) Then Return CType(Me._row.Item("Credential_ID"), Guid) Else Return Nothing
      End Get
   End Property

   Public ReadOnly Property Person_ID As Guid
      Get
         If Me._row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(Me._row.Item("Person_ID")) Then Return CType(Me._row.Item("Person_ID"), Guid) Else Return Nothing
      End Get
   End Property

   Public ReadOnly Property Person As String
      Get
         If Me._person Is Nothing AndAlso Me._row.RowState <> DataRowState.Deleted Then Me._person = CStr(Me._row.Item("GivenName") & " " & Me._row.Item("Surname"))

         Return Me._person
      End Get
   End Property

   Public Property Status As TransactionStatus
      Get
         If Me._row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(Me._row.Item("Status")) Then
            ' Status is stored as a one-letter code. Unknown codes, nulls and deleted rows all
            ' read as New.
            Select Case Me._row.Item("Status")
               Case "N"
                  Return TransactionStatus.New
               Case "H"
                  Return TransactionStatus.Hold
               Case "C"
                  Return TransactionStatus.Completed
               Case "R"
                  Return TransactionStatus.RecordOnly
            End Select
         End If

         Return TransactionStatus.New
      End Get
      Set(ByVal value As TransactionStatus)
         ' A value outside the four handled cases leaves the row untouched, but the change event
         ' is still raised.
         Select Case value
            Case TransactionStatus.New
               Me._row.Item("Status") = "N"
            Case TransactionStatus.Hold
               Me._row.Item("Status") = "H"
            Case TransactionStatus.Completed
               Me._row.Item("Status") = "C"
            Case TransactionStatus.RecordOnly
               Me._row.Item("Status") = "R"
         End Select

         Me.OnPropertyChanged(Transaction.StatusEventArgs)
      End Set
   End Property

   Public ReadOnly Property ResponseInstruction As ResponseInstruction
      Get
         ' The instruction is copied from Settings once and then cached.
         If _responseInstruction Is Nothing And Settings IsNot Nothing Then
            _responseInstruction = Settings.ResponseInstruction
         End If

         Return _responseInstruction
      End Get
   End Property

   Public Property Response As TransactionResponse
      Get
         ' Loaded through the DAL on first read. While the DAL returns Nothing, each read asks
         ' again, including the reads inside Save and RejectChanges.
         If Me._response Is Nothing Then Me._response = DAL.TransactionResponse.GetTransactionResponse(Me)

         Return Me._response
      End Get
      Set(ByVal value As TransactionResponse)
         Me._response = value
      End Set
   End Property

   Public ReadOnly Property Photo As ValvivioImage
      Get
         ' Not cached: each read asks the DAL for the person's image.
         If Me._row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(Me._row.Item("Person_ID")) Then Return DAL.JoinImageLookup.GetImage(CType(Me._row.Item("Person_ID"), Guid), Nothing) Else Return Nothing
      End Get
   End Property

   Public ReadOnly Property Settings As TransactionSettings
      Get
         ' Both Site_ID and Panel_ID must be set. Device_ID is passed when present, otherwise
         ' Panel_ID. A null DeviceType is passed as 0, because CInt(Nothing) is 0.
         If Me._settings Is Nothing AndAlso Me._row.RowState <> DataRowState.Deleted AndAlso Me.Site_ID <> Nothing AndAlso Me.Panel_ID <> Nothing Then
            Dim transSettings_ID As Guid = DAL.DeviceTransaction.GetTransactionSettings(If(Object.Equals(Me.Device_ID, Guid.Empty), Me.Panel_ID, Me.Device_ID), CType(Me._row.Item("TransType"), Integer), CInt(If(IsDBNull(Me._row.Item("DeviceType")), Nothing, Me._row.Item("DeviceType"))))

            If Not Object.Equals(transSettings_ID, Guid.Empty) Then
               ' The settings object is taken from the current principal's site list, not loaded
               ' anew, so only sites that principal holds can yield settings. Nothing is cached
               ' when no match is found.
               Dim currentSite As Site = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.ToList.Find(Function(x As Site) x.ID = Me.Site_ID)

               If currentSite IsNot Nothing Then Me._settings = currentSite.TransactionSettings.ToList.Find(Function(ts As TransactionSettings) ts.ID = transSettings_ID)
            End If
         End If

         Return Me._settings
      End Get
   End Property

   Public ReadOnly Property Colour As String
      Get
         ' Picks the holiday whose calculated date equals the transaction's local date; the "d"
         ' format round trip drops the time of day. Then takes the first view filter, in list
         ' order, whose time zone is active. A filter's zone is active when it is AllDay, or when
         ' ShouldBeOnInHolidayHours (holiday type plus 1) holds on a holiday, or
         ' ShouldBeOnInRegularHours holds otherwise. A filter that lists users also needs the
         ' current principal among them.
         If Me._colour Is Nothing And Settings IsNot Nothing AndAlso Me._row.RowState <> DataRowState.Deleted AndAlso Me.Site_ID <> Nothing Then
            Dim SiteHoliday As SiteHoliday = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.ToList.Find(Function(x As Site) x.ID = Me.Site_ID).Holidays.ToList.Find(Function(sh As SiteHoliday) sh.Holiday.CalculatedDate = CDate(Me.Date.ToString("d")))
            Dim vf As ViewFilter = Settings.ViewFilters.ToList.FirstOrDefault(Function(x As ViewFilter) If(x.Users.Count > 0, x.Users.Contains(CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)) And (x.TimeZone Is TimeZone.AllDay Or If(SiteHoliday IsNot Nothing, x.TimeZone.ShouldBeOnInHolidayHours(CType(SiteHoliday.HolidayType, DayType) + 1), x.TimeZone.ShouldBeOnInRegularHours())), x.TimeZone Is TimeZone.AllDay Or If(SiteHoliday IsNot Nothing, x.TimeZone.ShouldBeOnInHolidayHours(CType(SiteHoliday.HolidayType, DayType) + 1), x.TimeZone.ShouldBeOnInRegularHours())))
            If vf IsNot Nothing Then
               Me._colour = vf.TextColor
            End If
         End If

         Return Me._colour
      End Get
   End Property

   Public ReadOnly Property Sound As Sound
      Get
         ' Same holiday and view-filter selection as Colour, taking the filter's sound. A later
         ' read of Priority can overwrite this cached value.
         If Me._sound Is Nothing And Settings IsNot Nothing AndAlso Me._row.RowState <> DataRowState.Deleted AndAlso Me.Site_ID <> Nothing Then
            Dim SiteHoliday As SiteHoliday = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.ToList.Find(Function(x As Site) x.ID = Me.Site_ID).Holidays.ToList.Find(Function(sh As SiteHoliday) sh.Holiday.CalculatedDate = CDate(Me.Date.ToString("d")))
            Dim vf As ViewFilter = Settings.ViewFilters.ToList.FirstOrDefault(Function(x As ViewFilter) If(x.Users.Count > 0, x.Users.Contains(CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)) And (x.TimeZone Is TimeZone.AllDay Or If(SiteHoliday IsNot Nothing, x.TimeZone.ShouldBeOnInHolidayHours(CType(SiteHoliday.HolidayType, DayType) + 1), x.TimeZone.ShouldBeOnInRegularHours())), x.TimeZone Is TimeZone.AllDay Or If(SiteHoliday IsNot Nothing, x.TimeZone.ShouldBeOnInHolidayHours(CType(SiteHoliday.HolidayType, DayType) + 1), x.TimeZone.ShouldBeOnInRegularHours())))
            If vf IsNot Nothing Then
               Me._sound = vf.Sound
            End If
         End If

         Return Me._sound
      End Get
   End Property

   Public ReadOnly Property VideoAction As List(Of VideoAction)
      Get
         ' Fills the list once, with video actions from Settings. An action marked DuringTimeZone
         ' is taken when its zone is AllDay or on. Any other action is taken only when its zone is
         ' off; AllDay is not checked in that branch. If nothing matches, the list stays empty and
         ' is rebuilt on the next read.
         If Me._videoAction.Count = 0 And Settings IsNot Nothing AndAlso Me._row.RowState <> DataRowState.Deleted AndAlso Me.Site_ID <> Nothing Then
            Dim siteHoliday As SiteHoliday = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.ToList.Find(Function(x As Site) x.ID = Me.Site_ID).Holidays.ToList.Find(Function(sh As SiteHoliday) sh.Holiday.CalculatedDate = CDate(Me.Date.ToString("d")))
            For Each va As VideoAction In Settings.Actions.ToList.FindAll(Function(x As EventAction) x.EventType = EventActionType.VideoAction And If(x.DuringTimeZone, x.TimeZone Is TimeZone.AllDay Or If(siteHoliday IsNot Nothing, x.TimeZone.ShouldBeOnInHolidayHours(CType(siteHoliday.HolidayType, DayType) + 1), x.TimeZone.ShouldBeOnInRegularHours()), If(siteHoliday IsNot Nothing, Not x.TimeZone.ShouldBeOnInHolidayHours(CType(siteHoliday.HolidayType, DayType) + 1), Not x.TimeZone.ShouldBeOnInRegularHours())))
               Me._videoAction.Add(va)
            Next
         End If

         Return Me._videoAction
      End Get
   End Property

   Public ReadOnly Property MapAction As List(Of MapAction)
      Get
         ' Same selection rule as VideoAction, applied to map actions.
         If Me._mapAction.Count = 0 And Settings IsNot Nothing AndAlso Me._row.RowState <> DataRowState.Deleted AndAlso Me.Site_ID <> Nothing Then
            Dim siteHoliday As SiteHoliday = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.ToList.Find(Function(x As Site) x.ID = Me.Site_ID).Holidays.ToList.Find(Function(sh As SiteHoliday) sh.Holiday.CalculatedDate = CDate(Me.Date.ToString("d")))
            For Each ma As MapAction In Settings.Actions.ToList.FindAll(Function(x As EventAction) x.EventType = EventActionType.MapAction And If(x.DuringTimeZone, x.TimeZone Is TimeZone.AllDay Or If(siteHoliday IsNot Nothing, x.TimeZone.ShouldBeOnInHolidayHours(CType(siteHoliday.HolidayType, DayType) + 1), x.TimeZone.ShouldBeOnInRegularHours()), If(siteHoliday IsNot Nothing, Not x.TimeZone.ShouldBeOnInHolidayHours(CType(siteHoliday.HolidayType, DayType) + 1), Not x.TimeZone.ShouldBeOnInRegularHours())))
               Me._mapAction.Add(ma)
            Next
         End If

         Return Me._mapAction
      End Get
   End Property

   Public ReadOnly Property Priority As Priority
      Get
         ' Unlike Colour and Sound, only filters that carry a priority count, and they are sorted
         ' by Priority.Number ascending before the first active one is taken. For example, with
         ' active filters numbered 5 and 2, the filter numbered 2 wins. Its colour and sound
         ' replace any values already cached, and change events for both are raised.
         If Me._priority Is Nothing And Settings IsNot Nothing AndAlso Me._row.RowState <> DataRowState.Deleted AndAlso Me.Site_ID <> Nothing Then
            Dim SiteHoliday As SiteHoliday = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.ToList.Find(Function(x As Site) x.ID = Me.Site_ID).Holidays.ToList.Find(Function(sh As SiteHoliday) sh.Holiday.CalculatedDate = CDate(Me.Date.ToString("d")))
            Dim vf As ViewFilter = Settings.ViewFilters.ToList.Where(Function(x As ViewFilter) x.Priority IsNot Nothing).OrderBy(Function(x As ViewFilter) x.Priority.Number).FirstOrDefault(Function(x As ViewFilter) If(x.Users.Count > 0, x.Users.Contains(CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)) AndAlso (x.TimeZone Is TimeZone.AllDay Or If(SiteHoliday IsNot Nothing, x.TimeZone.ShouldBeOnInHolidayHours(CType(SiteHoliday.HolidayType, DayType) + 1), x.TimeZone.ShouldBeOnInRegularHours())), x.TimeZone Is TimeZone.AllDay Or If(SiteHoliday IsNot Nothing, x.TimeZone.ShouldBeOnInHolidayHours(CType(SiteHoliday.HolidayType, DayType) + 1), x.TimeZone.ShouldBeOnInRegularHours())))

            If vf IsNot Nothing Then
               Me._priority = vf.Priority
               Me._colour = vf.TextColor
               Me._sound = vf.Sound

               Me.OnPropertyChanged(Transaction.ColourEventArgs)
               Me.OnPropertyChanged(Transaction.SoundEventArgs)
            End If
         End If

         Return Me._priority
      End Get
   End Property

   Public ReadOnly Property PriorityNumber As Int32
      Get
         ' Computed once. Example: status Hold with a priority numbered 3 gives 3, while Completed
         ' or no priority gives 1000. The value is then kept until StatusChanged raises it to
         ' 1000.
         If _priorityNumber = -1 Then
            If Status <> TransactionStatus.Completed AndAlso Priority IsNot Nothing Then
               _priorityNumber = Priority.Number
            Else
               _priorityNumber = 1000
            End If
         End If

         Return _priorityNumber
      End Get
   End Property

   Public ReadOnly Property OptionalField1 As String
      Get
         ' Nulls become String.Empty rather than Nothing.
         Return If(IsDBNull(Me._row.Item("OptionalField1")), String.Empty, CStr(Me._row.Item("OptionalField1")))
      End Get
   End Property

   Public ReadOnly Property OptionalField2 As String
      Get
         Return If(IsDBNull(Me._row.Item("OptionalField2")), String.Empty, CStr(Me._row.Item("OptionalField2")))
      End Get
   End Property
#End Region

   Protected Friend Sub New(ByVal row As DataRow)
      MyBase.New(row)
      ' Each context names the member it covers and passes no service provider or items.
      Me.NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
      Me.StatusValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Status"}
   End Sub

   Public Sub Save()
      Dim success As Boolean = False

      ' When the shared state says no connection is possible, Save returns at once and does
      ' nothing.
      If DAL.DbExtensions.DatabaseState.CanConnect Then
         Try
            Using conn As DbConnection = GetNewConnection()
               conn.Open()

               Using trans As DbTransaction = conn.BeginTransaction()
                  Try
                     ' The response is written before the row, inside the same database
                     ' transaction, so either both persist or the rollback undoes both.
                     If Me.Response IsNot Nothing Then Me.Response.Save(trans)
                     DAL.SiteTransactions.Save(Me._row, trans)

                     trans.Commit()
                     success = True
                  Catch ex As System.Data.DBConcurrencyException
                     trans.Rollback()

                     Throw New ValvivioConcurrencyException()
                  Catch ex As Exception
                     ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))

                     trans.Rollback()

                     Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                  End Try
               End Using
            End Using
         Catch ex As System.Data.SqlClient.SqlException
            ErrorManagement.LogError(ex.ToString())

            DAL.DbExtensions.DatabaseState.CanConnect = False
            Exit Sub
         End Try

         ' Changes are accepted only after a successful commit, so a failed save leaves the row
         ' and response still marked as modified.
         If success Then
            DAL.SiteTransactions.AcceptChanges(Me._row)

            If Me.Response IsNot Nothing Then Me.Response.AcceptChanges()
            Me.Refresh()
         End If
      End If
   End Sub

   Public Overrides Sub RejectChanges()
      ' Reverts the row first, then announces Status so bindings reread the restored value, then
      ' reverts the response.
      DAL.SiteTransactions.RejectChanges(Me._row)
      Me.RaisePropertyChangedEvents()
      If Me.Response IsNot Nothing Then Me.Response.RejectChanges()
   End Sub

   Protected Friend Overrides Sub Delete()
      Throw New NotImplementedException()
   End Sub

   Public Function CreateTransactionResponse(ByVal Response As String) As TransactionResponse
      ' The new response is not assigned to Response; a caller has to set it for Save to write it.
      Return New TransactionResponse(Me, Response)
   End Function

   Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
      ' Reads the field rather than the property, so a response that was never loaded is not
      ' fetched just to refresh it.
      If Me._response IsNot Nothing Then Me._response.Refresh(keepChanges)
   End Sub

   Public Function GetFormattedCredentialNumber(ByVal credentialType As Enums.CredentialType, ByVal cardformat As CardFormat) As String
      ' DeviceType 18 rows store the credential in a form decoded by the Eplex conversion; all
      ' others use the raw hex conversion.
      If Not IsDBNull(Me._row.Item("DeviceType")) AndAlso Me._row.Item("DeviceType") = 18 Then
         Return Credential.EplexHexToFormattedCredential(Me.Credential_Number, credentialType, cardformat)
      Else
         Return Credential.RawHexToFormattedCredential(Me.Credential_Number, credentialType, cardformat)
      End If
   End Function

   Public Shared Function GetDescription(ByVal value As Enums.TransactionType) As String
      ' A custom name stored for the numeric type takes precedence. A null or blank one falls back
      ' to the localized resource for the enum member name.
      Dim customTrans As String = DAL.CustomTransactionName.GetCustomTransName(CInt(value))

      If String.IsNullOrWhiteSpace(customTrans) Then customTrans = Utils.GetEnumResource(value.ToString())

      Return customTrans
   End Function

   Private Shared Function GetDevice(ByVal value As Integer, ByVal panel_ID As Guid, ByVal device_ID As Guid) As String
      Dim ret As String = Nothing

      ' Maps the device-type code to the DAL lookup for that kind of device. Codes 6 and 9 name
      ' the panel; the others use device_ID or fixed text. Unlisted codes return Nothing.
      Select Case value
         'SMA
         Case 1, 21, 22, 23
            ret = DAL.Reader.GetReaderName(device_ID)
         Case 2, 5, 8
            ret = DAL.Door.GetDoorName(device_ID)
         Case 3, 4
            ret = DAL.Input.GetInputName(device_ID)
         Case 6, 9
            ret = DAL.Panel.GetPanelName(panel_ID)
         Case 7
            ret = DAL.TimeZone.GetTimeZoneName(device_ID)
         Case 10
            ret = DAL.AuxiliaryOutput.GetAuxiliaryOutputName(device_ID)
         Case 11
            ret = "Locker"

            'LockerLink
         Case 15
            ret = DAL.IOCB.GetIOCBName(device_ID)
         Case 12
            ret = Utils.GetResource("CabA") 'cab = A
         Case 13
            ret = Utils.GetResource("CabB") 'cab = B
         Case 14, 16, 17
            ret = DAL.Floor.GetFloorName(device_ID)

         Case 30
            ret = DAL.IntrusionZone.GetZoneName(device_ID)
         Case 31
            ret = DAL.IntrusionPartition.GetPartitonName(device_ID)
         Case 32
            ret = DAL.IntrusionArea.GetAreaName(device_ID)

            'ePlex
         Case 18
            ret = DAL.EPlexDoor.GetEplexDoorName(device_ID)
      End Select

      Return ret
   End Function

   Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
      Throw New NotImplementedException()
   End Sub

   Protected Overrides Sub RaisePropertyChangedEvents()
      ' Only Status is announced, because it is the only property with a setter; the other
      ' properties read the row or caches.
      Me.OnPropertyChanged(Transaction.StatusEventArgs)
   End Sub

   ''' <summary>
   ''' Called when the status changes elsewhere. Moving to Completed pushes a lower cached priority
   ''' number up to 1000 and announces it.
   ''' </summary>
   Protected Friend Sub StatusChanged()
      Me.OnPropertyChanged(Transaction.StatusEventArgs)

      If Status = TransactionStatus.Completed AndAlso PriorityNumber < 1000 Then
         _priorityNumber = 1000
         Me.OnPropertyChanged(Transaction.PriorityNumberEventArgs)
      End If
   End Sub

#Region " Data Binding "
   Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
      ' The event is handed to MTDispatchHelper.BeginInvoke rather than raised inline. The lambda
      ' captures e, so each call raises with the arguments it was given.
      MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
   End Sub
#End Region

   Public Shared Function RetrieveTransaction(ByVal transactionID As Guid) As Transaction
      ' The role check comes before any data access, so callers without View-OnlineTransactions
      ' get a SecurityException and nothing is read.
      If Not Threading.Thread.CurrentPrincipal.IsInRole("View-OnlineTransactions") Then Throw New Security.SecurityException()

      Return DAL.SiteTransactions.RetrieveTransaction(transactionID)
   End Function
End Class
