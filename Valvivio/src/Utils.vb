#Region " Imports "

Imports System.Security
Imports System.IO
Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Threading

#End Region


''' <summary>
''' All members are Shared, so nothing here holds per-instance state.
''' </summary>
Public Class Utils

#Region " ResourceManager "

    ''' <summary>
    ''' Each manager is created on the first read of its property and then reused. The base names
    ''' must match resources embedded in this assembly, or the first GetString throws
    ''' MissingManifestResourceException.
    ''' </summary>
    Private Shared _defaultResourceManager As System.Resources.ResourceManager
    Private Shared _enumResourceManager As System.Resources.ResourceManager
    Private Shared _dataValidationResourceManager As System.Resources.ResourceManager
    Private Shared _uiResourceManager As System.Resources.ResourceManager
    Private Shared _regularExpressionResourceManager As System.Resources.ResourceManager

    Public Shared ReadOnly Property DefaultResourceManager() As System.Resources.ResourceManager
        Get
            If (_defaultResourceManager Is Nothing) Then _defaultResourceManager = New System.Resources.ResourceManager("Valvivio.Resource", System.Reflection.Assembly.GetExecutingAssembly())
            Return _defaultResourceManager
        End Get
    End Property

    Public Shared ReadOnly Property EnumResourceManager() As System.Resources.ResourceManager
        Get
            If (_enumResourceManager Is Nothing) Then _enumResourceManager = New System.Resources.ResourceManager("Valvivio.EnumResource", System.Reflection.Assembly.GetExecutingAssembly())
            Return _enumResourceManager
        End Get
    End Property

    Public Shared ReadOnly Property DataValidationResourceManager() As System.Resources.ResourceManager
        Get
            If (_dataValidationResourceManager Is Nothing) Then _dataValidationResourceManager = New System.Resources.ResourceManager("Valvivio.DataValidation", System.Reflection.Assembly.GetExecutingAssembly())
            Return _dataValidationResourceManager
        End Get
    End Property

    Public Shared ReadOnly Property UIResourceManager() As System.Resources.ResourceManager
        Get
            If (_uiResourceManager Is Nothing) Then _uiResourceManager = New System.Resources.ResourceManager("Valvivio.UIResource", System.Reflection.Assembly.GetExecutingAssembly())
            Return _uiResourceManager
        End Get
    End Property
    ''' <summary>
    ''' Returns RegularExpressionResourceManager.
    ''' </summary>
    Public Shared ReadOnly Property RegularExpressionResourceManager() As System.Resources.ResourceManager
        Get
            If (_regularExpressionResourceManager Is Nothing) Then _regularExpressionResourceManager = New System.Resources.ResourceManager("Valvivio.RegularExpressions", System.Reflection.Assembly.GetExecutingAssembly())
            Return _regularExpressionResourceManager
        End Get
    End Property
#End Region

#Region " Validation "

    Public Shared Function ValidateEmailAddresses(ByVal [str] As String) As Boolean
        Dim splitChar As Char = If([str].Contains(","), ","c, ";"c)
        Dim listOfEmails As String() = [str].Split(splitChar)
        Dim pattern As String = RegularExpressionResources.GetString("emailRegPattern")
        Dim regex As New Regex(pattern)
        If listOfEmails.Count > 0 Then
            For Each email As String In listOfEmails
                If Not regex.IsMatch(email) Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function

#End Region

#Region " SecureString "

    ''' <summary>
    ''' Returns SecureString value to String
    ''' </summary>
    ''' <param name="value"></param>
    Private Shared Function SecureStringToString(ByVal value As SecureString) As String
        ' The plaintext sits in an unmanaged BSTR until the Finally block frees it, even if
        ' PtrToStringBSTR throws.
        Dim valuePtr As IntPtr = Runtime.InteropServices.Marshal.SecureStringToBSTR(value)
        Try
            Return Runtime.InteropServices.Marshal.PtrToStringBSTR(valuePtr)
        Finally
            Runtime.InteropServices.Marshal.FreeBSTR(valuePtr)
        End Try
    End Function

#End Region

#Region " Resources "

    ''' <summary>
    ''' Returns the resource value matching the specified key. Uses the current UI culture.
    ''' </summary>
    ''' <param name="value">The resource key</param>
    Public Shared Function GetResource(ByVal value As String) As String
        Return GetResource(value, Thread.CurrentThread.CurrentUICulture)
    End Function


    ''' <summary>
    ''' Returns the resource value matching the specified key
    ''' </summary>
    ''' <param name="value">The resource key</param>
    ''' <param name="culture">Reserved. Language.</param>
    Public Shared Function GetResource(ByVal value As String, ByVal culture As CultureInfo) As String
        ' Lookup order is default, then data validation, then UI. The first non-empty value wins,
        ' so a key present in several files takes its value from the default resources. An empty
        ' value falls through to the next manager, and Nothing is returned if no manager has the
        ' key.
        Dim resource As String = DefaultResourceManager.GetString(value, culture)

        If String.IsNullOrEmpty(resource) Then
            resource = DataValidationResourceManager.GetString(value, culture)
        End If

        If String.IsNullOrEmpty(resource) Then
            resource = UIResourceManager.GetString(value, culture)
        End If

        Return resource
    End Function

    ''' <summary>
    ''' Returns enumerator type value. Uses the current UI culture.
    ''' </summary>
    ''' <param name="value">The enumResource key</param>
    Public Shared Function GetEnumResource(ByVal value As String) As String
        Return GetEnumResource(value, Thread.CurrentThread.CurrentUICulture)
    End Function


    ''' <summary>
    ''' Returns enumerator type value.
    ''' </summary>
    ''' <param name="value">The resource key</param>
    ''' <param name="culture">Reserved. Language.</param>
    Public Shared Function GetEnumResource(ByVal value As String, ByVal culture As CultureInfo) As String
        ' Only the enum resources are searched, with no fallback; an unknown key gives Nothing.
        Return EnumResourceManager.GetString(value, culture)
    End Function

    ''' <summary>
    ''' Gets the enumeration to resource.
    ''' </summary>
    ''' <param name="enumerator">The enumerator.</param>
    ''' <returns>System.String.</returns>
    Public Shared Function GetEnumResource(ByVal enumerator As [Enum]) As String
        ' ToString gives "A, B" for combined flags and digits for an undefined value. Neither
        ' names a field, so the result is String.Empty.
        Dim enumName As Reflection.FieldInfo = enumerator.GetType().GetField(enumerator.ToString)
        If enumName IsNot Nothing Then
            ' Only the first LocalizedDescription is used. Reading its Description performs the
            ' resource lookup, and the member name is used when there is no attribute or the
            ' description is empty.
            Dim attribs As LocalizedDescriptionAttribute() = DirectCast(enumName.GetCustomAttributes(GetType(LocalizedDescriptionAttribute), False), LocalizedDescriptionAttribute())
            If attribs.Length > 0 Then
                If Not String.IsNullOrEmpty(attribs(0).Description) Then Return attribs(0).Description
            End If
            Return enumerator.ToString()
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the resource value matching the specified key
    ''' </summary>
    ''' <param name="value">The resource key</param>
    Public Shared Function GetDataValidationResource(ByVal value As String) As String
        Return DataValidationResourceManager.GetString(value, Thread.CurrentThread.CurrentUICulture)
    End Function

    ''' <summary>
    ''' Returns the resource value matching the specified key
    ''' </summary>
    ''' <param name="value">The resource key</param>
    Public Shared Function GetDataRegexResource(ByVal value As String) As String
        Return RegularExpressionResourceManager.GetString(value, Thread.CurrentThread.CurrentUICulture)
    End Function

#End Region

#Region " Misc "

    ''' <summary>
    ''' Converts an Enum to a datatable with Description for display on the user interface.
    ''' </summary>
    ''' <param name="enumType">Enumeration type</param>
    Public Shared Function EnumToDataTable(ByVal enumType As Type) As DataTable

        Dim table As New DataTable()
        ' The Value column has the enum's underlying integral type, so bound controls receive
        ' numbers rather than enum objects.
        table.Columns.Add("Value", [Enum].GetUnderlyingType(enumType))
        table.Columns.Add("Description", GetType(String))

        Dim values As String() = [Enum].GetNames(enumType)
        For Each s As String In values
            ' The member name is the resource key here, not the key given in its
            ' LocalizedDescription attribute. A name with no entry leaves the Description cell
            ' null.
            table.Rows.Add([Enum].Parse(enumType, s), Utils.GetEnumResource(s))
        Next
        Return table

    End Function


    ''' <summary>
    ''' Gets data from a source table and writes it to a comma separated value stream. The data is
    ''' derived from each column (column values) and each row (column names). Composite values 
    ''' (e.g. DateTime) are identified by using the ToString method. Data values are surrounded
    ''' by quotes to mark their boundaries. Existing quotes inside text are replaced with a pair of
    ''' quotes to "escape" them.
    ''' </summary>
    ''' <param name="sourceTable">The data source to write to CSV.</param>
    ''' <param name="writer">A reference to a TextWriter or any of its derived classes.</param>
    ''' <param name="includeHeaders">The flag whether to write column names.</param>
    ''' <param name="flushWriter">The flag whether to flush the writer after write completes. 
    ''' Defaults to true (backwards compatibility) but for writing large amounts of data during
    ''' export, set to false for optimization.</param>
    Public Shared Sub WriteDataTable(ByVal sourceTable As DataTable, ByVal writer As TextWriter, ByVal includeHeaders As Boolean, Optional ByVal flushWriter As Boolean = True)
        Dim IEHeaderValues As IEnumerable(Of String) = Nothing

        ' include headers first - put each column's caption in quotes and strings from each column are separated by commas and written as a single line:
        If includeHeaders Then IEHeaderValues = (From column As DataColumn In sourceTable.Columns.OfType(Of DataColumn)() Select ReplaceQuotes(column.Caption))
        WriteDataTable(sourceTable, writer, includeHeaders, IEHeaderValues, flushWriter)
    End Sub

    ''' <summary>
    ''' Gets data from a source table and writes it to a comma separated value stream. The data is
    ''' derived from each column (column values) and each row (column names). Composite values 
    ''' (e.g. DateTime) are identified by using the ToString method. Data values are surrounded
    ''' by quotes to mark their boundaries. Existing quotes inside text are replaced with a pair of
    ''' quotes to "escape" them.
    ''' </summary>
    ''' <param name="sourceTable">The data source to write to CSV.</param>
    ''' <param name="writer">A reference to a TextWriter or any of its derived classes.</param>
    ''' <param name="includeHeaders">The flag whether to write column names.</param>
    ''' <param name="headerValues">Column names</param>
    ''' <param name="flushWriter">The flag whether to flush the writer after write completes. 
    ''' Defaults to true (backwards compatibility) but for writing large amounts of data during
    ''' export, set to false for optimization.</param>
    Public Shared Sub WriteDataTable(ByVal sourceTable As DataTable, ByVal writer As TextWriter, ByVal includeHeaders As Boolean, ByVal headerValues As IEnumerable(Of String), Optional ByVal flushWriter As Boolean = True)
        ' Header values are written exactly as given. Callers must supply them already quoted and
        ' escaped, one per column.
        If includeHeaders Then writer.WriteLine(String.Join(",", headerValues))
        Dim IEFieldValues As IEnumerable(Of String) = Nothing
        For Each row As DataRow In sourceTable.Rows
            ' DBNull.ToString is empty, so null cells become "". Dates and numbers use the current
            ' culture's ToString. Example: 5 becomes "5", and She said "hi" becomes "She said
            ' ""hi""".
            IEFieldValues = (From field As Object In row.ItemArray Select ReplaceQuotes(field.ToString))
            writer.WriteLine(String.Join(",", IEFieldValues))
        Next
        ' With flushWriter False, the caller must flush or dispose the writer, or the last lines
        ' may stay buffered.
        If flushWriter Then writer.Flush()
    End Sub

    ''' <summary>
    ''' Given a string, returns the same string surrounded by double quotes. Any inner double quotes are
    ''' "escaped" by using a pair of double quotes instead of a single one.
    ''' </summary>
    ''' <param name="value">The data to place in a string - the value is replaced if it contains double or single quotes.</param>
    ''' <returns>Original data surrounded by quotes, original double quotes doubled.</returns>
    Private Shared Function ReplaceQuotes(ByVal value As String) As String
        ' Example: ab"c becomes "ab""c". Single quotes pass through unchanged, and a Nothing value
        ' throws.
        Return """" & value.Replace("""", """""") & """"   ' put any strings, enclosed in quotes, into the line of column text.
    End Function

#End Region

#Region " Date Functions "

    Public Shared Function ConvertDateToUTCDate(ByVal dateToConvert As Date) As Date
        ' Kind is forced to Local whatever the input kind, so the value is always read as local
        ' wall-clock time. Example: at UTC+2, 10:00 becomes 08:00. A local time skipped by a
        ' daylight-saving change throws ArgumentException.
        Return TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(dateToConvert, DateTimeKind.Local), TimeZoneInfo.Local)
    End Function

    Public Shared Function ConvertDateToUTCDate(ByVal dateToConvert As Date, ByVal regionalTimeZoneInfo As TimeZoneInfo) As Date
        ' Kind is set to Unspecified so the value is read as wall-clock time in the given zone.
        ' ConvertTimeToUtc throws if a Local-kind value is paired with a zone other than Local.
        Return TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(dateToConvert, DateTimeKind.Unspecified), regionalTimeZoneInfo)
    End Function

    Public Shared Function ConvertDateFromUTCDate(ByVal dateToConvert As Date) As Date
        ' Kind is forced to Utc, so the input is read as UTC even if it is tagged Local.
        Return TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(dateToConvert, DateTimeKind.Utc), TimeZoneInfo.Local)
    End Function

    Public Shared Function ConvertDateFromUTCDate(ByVal dateToConvert As Date, ByVal regionalTimeZoneInfo As TimeZoneInfo) As Date
        Return TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(dateToConvert, DateTimeKind.Utc), regionalTimeZoneInfo)
    End Function

#End Region

    ''' <summary>
    ''' Reverses the caller's array in place and returns that same array, typed as Object.
    ''' </summary>
    Public Shared Function ReverseBytes(inArray As Byte()) As Object
        Array.Reverse(inArray)
        Return inArray
    End Function

    Public Shared Function FormatMAC(ByVal MAC As String) As String
        ' Puts a colon after every two characters, then trims the trailing one. "001A2B3C4D5E"
        ' becomes "00:1A:2B:3C:4D:5E", and odd input such as "0012A" becomes "00:12:A". No hex
        ' check is done.
        Return Regex.Replace(MAC, "(.{2})", "$1:").TrimEnd(":")  ' Format the value to: aa:aa:aa:aa:aa:aa
    End Function

    Public Shared Function DateFormatWithMilliseconds() As String
        ' Adds ".fff" after the seconds field. "h:mm:ss tt" becomes "h:mm:ss.fff tt". ":ss" is
        ' tried before ":s", so two-digit seconds are not split. A pattern with no seconds gets no
        ' milliseconds.
        Return String.Format("{0} {1}", DateTimeFormatInfo.CurrentInfo.ShortDatePattern, Regex.Replace(DateTimeFormatInfo.CurrentInfo.LongTimePattern, "(:ss|:s)", "$1.fff"))
    End Function

    ''' <summary>
    ''' Adds a parameter of the given type (and size, when one is given) holding the value to a
    ''' command's parameters.
    ''' </summary>
    Friend Shared Sub AddWithValue(parameters As DbParameterCollection, name As String, value As Object, type As DbDataType, Optional size As Integer = 0)
        parameters.Add(If(size > 0, DAL.Common.CreateParameterWithValue(name, type, size, value), DAL.Common.CreateParameterWithValue(name, type, value)))
    End Sub

End Class
