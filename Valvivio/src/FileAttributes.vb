#Region " Imports "

Imports System.IO
Imports System.Reflection

#End Region

''' <summary>
''' Values describe the executing assembly, which is this library rather than the host executable.
''' Each is read once and then cached.
''' </summary>
Public Class FileAttributes

#Region " Properties "

    Private Shared _assemblyTitle As String
    Public Shared ReadOnly Property AssemblyTitle() As String
        Get
            If _assemblyTitle Is Nothing Then
                ' Get all Title attributes on this assembly
                Dim attributes() = Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyTitleAttribute), False)

                ' If at least one was found, return the first
                If attributes.Length > 0 Then
                    Dim titleAttribute = DirectCast(attributes(0), AssemblyTitleAttribute)
                    If titleAttribute.Title <> "" Then
                        _assemblyTitle = titleAttribute.Title
                    End If
                End If

                ' If no attribute found, or it was zero-length, return the .EXE name
                If String.IsNullOrEmpty(_assemblyTitle) Then _assemblyTitle = System.IO.Path.GetFileNameWithoutExtension(Reflection.Assembly.GetExecutingAssembly().CodeBase)
            End If
            Return _assemblyTitle
        End Get
    End Property

    Private Shared _assemblyVersion As String
    ''' <summary>
    ''' Returns the version of the assembly
    ''' </summary>
    Public Shared ReadOnly Property AssemblyVersion() As String
        Get
            If _assemblyVersion Is Nothing Then
                ' The full four-part version string, computed on first read.
                _assemblyVersion = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
            End If
            Return _assemblyVersion
        End Get
    End Property

    Private Shared _assemblyProduct As String
    ''' <summary>
    ''' Returns the product name of the assembly, or its title where it names none.
    ''' </summary>
    Public Shared ReadOnly Property AssemblyProduct() As String
        Get
            If _assemblyProduct Is Nothing Then
                Dim attributes() = Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyProductAttribute), False)
                If attributes.Length > 0 Then _assemblyProduct = DirectCast(attributes(0), AssemblyProductAttribute).Product
                If String.IsNullOrEmpty(_assemblyProduct) Then _assemblyProduct = AssemblyTitle
            End If
            Return _assemblyProduct
        End Get
    End Property

    Private Shared _assemblyCopyright As String
    ''' <summary>
    ''' Returns the copyright notice of the assembly, or an empty string where it names none.
    ''' </summary>
    Public Shared ReadOnly Property AssemblyCopyright() As String
        Get
            If _assemblyCopyright Is Nothing Then
                Dim attributes() = Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyCopyrightAttribute), False)
                _assemblyCopyright = If(attributes.Length > 0, DirectCast(attributes(0), AssemblyCopyrightAttribute).Copyright, String.Empty)
            End If
            Return _assemblyCopyright
        End Get
    End Property

#End Region

End Class
