' Reads and writes certificate records in a database table, selecting them by certificate type or
' by common name. Private builders create the parameterized select, insert, update and delete
' commands. Each public method opens a fresh connection through Common, fills in the parameter
' values and runs one command. Exceptions thrown inside the Try blocks are logged through
' ErrorManagement instead of being rethrown, so callers get Nothing, an empty collection or a
' count of zero. Nested Using blocks dispose of the connection and the command on every path.
#Region " Imports "

Imports System.Data.SqlClient
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

#End Region

Namespace DAL

	Friend Class X509Certificate

#Region " Constants "

		''' <summary>
		''' Only GetTable reads this name; the SQL text below spells out the table name separately,
		''' so renaming the table means changing both.
		''' </summary>
		Private Shared tableName As String = "X509Certificate"

#End Region

#Region " Get Table "

		Private Shared Function GetTable() As Object

			Return Common.CreateTableAndFillSchema(tableName)

		End Function

#End Region

#Region " Get Command "

#Region " Select "

		Private Shared Function GetSelectCommand() As DbCommand

			Dim cmd As DbCommand
			cmd = Common.GetNewCommand()

			cmd.CommandText = "SELECT [CertificateData] FROM [X509Certificate] WHERE [CertificateType] = @CertificateType"

			cmd.Parameters.Add(CreateParameter("@CertificateType", Enums.DbDataType.Int, 4, "CertificateType", DataRowVersion.Current, False, ParameterDirection.Input))

			Return cmd

		End Function

#End Region

#Region " Lookup "


#End Region

#Region " Insert "

		''' <summary>
		''' Runs the insert stored procedure with name, type, certificate and key; a size of -1 is
		''' passed for both binary parameters.
		''' </summary>
		Private Shared Function GetInsertCommand() As DbCommand

			Dim cmd As DbCommand
			cmd = Common.GetNewCommand()

			cmd.CommandText = "InsertX509Certificate"
			cmd.CommandType = CommandType.StoredProcedure

			cmd.Parameters.Add(CreateParameter("@CommonName", Enums.DbDataType.NVarChar, 255, "CommonName", DataRowVersion.Current))
			cmd.Parameters.Add(CreateParameter("@CertificateType", Enums.DbDataType.Int, 4, "CertificateType", DataRowVersion.Current))
			cmd.Parameters.Add(CreateParameter("@CertificateData", Enums.DbDataType.Image, -1, "CertificateData", DataRowVersion.Current))
			cmd.Parameters.Add(CreateParameter("@PrivateKey", Enums.DbDataType.Image, -1, "PrivateKey", DataRowVersion.Current))

			Return cmd

		End Function

#End Region

#Region " Update "

		''' <summary>
		''' Identifies the row by the original CommonName and the 8-byte original RowVersion;
		''' PrivateKey is the only parameter that takes the current row value.
		''' </summary>
		Private Shared Function GetUpdateCommand() As DbCommand

			Dim cmd As DbCommand
			cmd = Common.GetNewCommand()

			cmd.CommandText = "UpdateX509Certificate"
			cmd.CommandType = CommandType.StoredProcedure

			cmd.Parameters.Add(CreateParameter("@CommonName", Enums.DbDataType.NVarChar, 255, "CommonName", DataRowVersion.Original))
			cmd.Parameters.Add(CreateParameter("@RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original))
			cmd.Parameters.Add(CreateParameter("@PrivateKey", Enums.DbDataType.Image, -1, "PrivateKey", DataRowVersion.Current))

			Return cmd

		End Function

#End Region

#Region " Delete "

		''' <summary>
		''' The delete procedure receives only the original common name, so the certificate type
		''' plays no part in choosing the row.
		''' </summary>
		Private Shared Function GetDeleteCommand() As DbCommand

			Dim cmd As DbCommand
			cmd = Common.GetNewCommand()

			cmd.CommandText = "DeleteX509Certificate"
			cmd.CommandType = CommandType.StoredProcedure

			cmd.Parameters.Add(CreateParameter("@CommonName", Enums.DbDataType.NVarChar, 255, "CommonName", DataRowVersion.Original))

			Return cmd

		End Function

#End Region

#End Region

#Region " FillDataSet "


#End Region

		''' <summary>
		''' Returns the CertificateData of the first RootCa row read, or Nothing when no row matches
		''' or the connection does not open. Errors inside the Try, including a value that cannot
		''' convert to Byte(), are logged and also yield Nothing. If several root rows exist, only
		''' the first one returned is used.
		''' </summary>
		Public Shared Function GetRootCertificate() As Byte()

			Dim bytes As Byte() = Nothing


			Using conn = Common.GetNewConnection

				Using cmd = X509Certificate.GetSelectCommand

					cmd.Connection = conn
					cmd.Parameters("@CertificateType").Value = Enums.X509CertificateType.RootCa

					If Common.OpenConnection(conn) Then

						Try

							Using reader = cmd.ExecuteReader

								If reader.Read Then

									bytes = reader.GetValue(0)

								End If

								reader.Close()

							End Using

						Catch ex As Exception

							ErrorManagement.LogError(String.Format("Error retrieving root certificate from store.{0}{1}", Environment.NewLine, ex.ToString()))

						End Try

					End If

				End Using

			End Using

			Return bytes

		End Function

		''' <summary>
		''' Returns the affected-row count that ExecuteNonQuery reports for the procedure; it stays
		''' 0 if the connection does not open or the insert throws.
		''' </summary>
		Public Shared Function InsertRootCertificate(certificateBytes As Byte(), keyBytes As Byte()) As Integer

			Dim rows As Integer = 0

			Using conn = Common.GetNewConnection

				Using cmd = X509Certificate.GetInsertCommand

					cmd.Connection = conn
					' GetPrivateKey looks up keys by common name, so the root's key can only be
					' found under this fixed string.
					cmd.Parameters("@CommonName").Value = "CN=renrara .Net Root CA"
					cmd.Parameters("@CertificateType").Value = Enums.X509CertificateType.RootCa
					cmd.Parameters("@CertificateData").Value = certificateBytes
					cmd.Parameters("@PrivateKey").Value = keyBytes
					If Common.OpenConnection(conn) Then
						Try
							rows = cmd.ExecuteNonQuery
						Catch ex As Exception

							ErrorManagement.LogError(String.Format("Error inserting root certificate to store.{0}{1}", Environment.NewLine, ex.ToString()))

						End Try
					End If

				End Using

			End Using

			Return rows

		End Function

		''' <summary>
		''' Collects the CertificateData of every row of the given type and never returns Nothing.
		''' If no rows match or the connection does not open, the collection is empty. If an error
		''' occurs partway through reading, the rows already added stay in it; for example, a
		''' failure on the third row returns the first two.
		''' </summary>
		Private Shared Function GetPublicCertificates(certificateType As Integer) As ICollection(Of Byte())

			Dim intermediateCertificates As ICollection(Of Byte()) = New Collection(Of Byte())


			Using conn = Common.GetNewConnection

				Using cmd = X509Certificate.GetSelectCommand

					cmd.Connection = conn
					cmd.Parameters("@CertificateType").Value = certificateType

					If Common.OpenConnection(conn) Then
						Try
							Using reader = cmd.ExecuteReader

								While reader.Read

									' GetValue returns an Object, which converts implicitly to
									' Byte() as it is added.
									intermediateCertificates.Add(reader.GetValue(0))

								End While

								reader.Close()

							End Using

						Catch ex As Exception

							ErrorManagement.LogError(String.Format("Error retrieving certificate data from store.{0}{1}", Environment.NewLine, ex.ToString()))

						End Try
					End If

				End Using

			End Using

			Return intermediateCertificates

		End Function

		''' <summary>
		''' Passes the Intermediary enum value into the Integer parameter of GetPublicCertificates.
		''' </summary>
		Public Shared Function GetIntermediateCertificates() As ICollection(Of Byte())

			Return GetPublicCertificates(Enums.X509CertificateType.Intermediary)

		End Function

		''' <summary>
		''' Same pattern as InsertRootCertificate, but the caller supplies the common name and the
		''' type is Intermediary.
		''' </summary>
		Public Shared Function InsertIntermediateCertificate(commonName As String, certificateBytes As Byte(), keyBytes As Byte()) As Integer

			Dim rows As Integer = 0

			Using conn = Common.GetNewConnection

				Using cmd = X509Certificate.GetInsertCommand

					cmd.Connection = conn
					cmd.Parameters("@CommonName").Value = commonName
					cmd.Parameters("@CertificateType").Value = Enums.X509CertificateType.Intermediary
					cmd.Parameters("@CertificateData").Value = certificateBytes
					cmd.Parameters("@PrivateKey").Value = keyBytes

					If Common.OpenConnection(conn) Then
						Try
							rows = cmd.ExecuteNonQuery
						Catch ex As Exception

							ErrorManagement.LogError(String.Format("Error inserting intermediate certificate to store.{0}{1}", Environment.NewLine, ex.ToString()))

						End Try
					End If

				End Using

			End Using

			Return rows

		End Function

		''' <summary>
		''' Passes the EndEntity enum value into the Integer parameter of GetPublicCertificates.
		''' </summary>
		Public Shared Function GetEndEntityCertificates() As ICollection(Of Byte())

			Return GetPublicCertificates(Enums.X509CertificateType.EndEntity)

		End Function

		''' <summary>
		''' Same pattern as InsertIntermediateCertificate, with the type fixed to EndEntity.
		''' </summary>
		Public Shared Function InsertEndEntityCertificate(commonName As String, certificateBytes As Byte(), keyBytes As Byte()) As Integer

			Dim rows As Integer = 0

			Using conn = Common.GetNewConnection

				Using cmd = X509Certificate.GetInsertCommand

					cmd.Connection = conn
					cmd.Parameters("@CommonName").Value = commonName
					cmd.Parameters("@CertificateType").Value = Enums.X509CertificateType.EndEntity
					cmd.Parameters("@CertificateData").Value = certificateBytes
					cmd.Parameters("@PrivateKey").Value = keyBytes

					If Common.OpenConnection(conn) Then
						Try
							rows = cmd.ExecuteNonQuery
						Catch ex As Exception

							ErrorManagement.LogError(String.Format("Error inserting end entity certificate to store.{0}{1}", Environment.NewLine, ex.ToString()))

						End Try
					End If

				End Using

			End Using

			Return rows

		End Function

		''' <summary>
		''' Builds its own ad hoc query instead of using the command builders and looks up the key
		''' by common name alone, regardless of type. It returns the first matching PrivateKey, or
		''' Nothing when no row matches, the connection does not open, or an error is logged.
		''' </summary>
		Friend Shared Function GetPrivateKey(commonName As String) As Byte()

			Dim bytes As Byte() = Nothing


			Using conn = Common.GetNewConnection

				Using cmd = Common.GetNewCommand("SELECT [PrivateKey] FROM [X509Certificate] WHERE [CommonName] = @CommonName", conn)

					' CreateParameterWithValue sets the value as the parameter is created, so no
					' later assignment is needed.
					cmd.Parameters.Add(CreateParameterWithValue("@CommonName", Enums.DbDataType.NVarChar, 255, commonName))

					If Common.OpenConnection(conn) Then

						Try

							Using reader = cmd.ExecuteReader

								If reader.Read Then

									bytes = reader.GetValue(0)

								End If

							End Using

						Catch ex As Exception

							ErrorManagement.LogError(String.Format("Error retrieving private key from store.{0}{1}", Environment.NewLine, ex.ToString()))

						End Try

					End If

				End Using

			End Using

			Return bytes

		End Function

		''' <summary>
		''' Returns the count that ExecuteNonQuery reports for the delete procedure; it stays 0 if
		''' the connection does not open or the call throws and is logged.
		''' </summary>
		Public Shared Function DeleteEndEntityCertificate(commonName As String) As Integer

			Dim rows As Integer = 0

			Using conn = Common.GetNewConnection

				Using cmd = X509Certificate.GetDeleteCommand

					cmd.Connection = conn
					cmd.Parameters("@CommonName").Value = commonName

					If Common.OpenConnection(conn) Then
						Try
							rows = cmd.ExecuteNonQuery
						Catch ex As Exception

							ErrorManagement.LogError(String.Format("Error deleting end entity certificate from store.{0}{1}", Environment.NewLine, ex.ToString()))

						End Try
					End If

				End Using

			End Using

			Return rows

		End Function

#Region " Collection Select "

#End Region

#Region " Single Item Select "


#End Region

#Region " Validation "

#End Region

#Region " Insert "

#End Region

#Region " Update "

#End Region

#Region " Delete "

#End Region

#Region " Private "

#End Region

	End Class

End Namespace
