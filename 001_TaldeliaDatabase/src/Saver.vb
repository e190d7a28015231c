''' <summary>
''' Writes pending changes through one database transaction. Create takes the connection from the
''' transaction, and CreateCommand enlists every command in it. Save walks a sequence of dirty
''' objects and builds an INSERT, UPDATE or DELETE for each one, running them strictly in order. For
''' inserts, custom keys are fetched before the INSERT and auto-number keys are read back after it;
''' in both cases the key attribute's command text is run and the scalar result is written into the
''' instance. A statement affecting zero rows throws, and the saver never commits or rolls back, so
''' that is left to the transaction's owner.
''' </summary>
Public Class Saver
	Inherits Loader

#Region "Static Properties"

	Public Shared Function Create(trn As System.Data.IDbTransaction, prefix As String) As Saver
		If trn Is Nothing Then
			Throw New ArgumentNullException("trn")
		End If
		If prefix Is Nothing Then
			Throw New ArgumentNullException("prefix")
		End If

		' The connection is taken from the transaction, which keeps the two paired for every
		' command this saver creates.
		Return New Saver(trn.Connection, trn, prefix)
	End Function

#End Region

#Region "Constructor"

	Private Sub New(cn As System.Data.IDbConnection, trn As System.Data.IDbTransaction, prefix As String)
		MyBase.New(cn, prefix)
		Transaction = trn
	End Sub

#End Region

#Region "Properties"

	Public Property Transaction As System.Data.IDbTransaction
		Get
			Return _transaction
		End Get
		Private Set(value As System.Data.IDbTransaction)
			_transaction = value
		End Set
	End Property
	Private _transaction As System.Data.IDbTransaction

#End Region

#Region "Public methods"

	Public Overrides Function CreateCommand(text As String) As System.Data.IDbCommand
		Dim c = MyBase.CreateCommand(text)
		' Every command is enlisted, including the key lookups; ADO.NET providers such as
		' SqlClient reject a command on a connection with a pending transaction unless it is set.
		c.Transaction = Transaction

		Return c
	End Function

#Region "Save"

	Public Sub SaveAsNew(instance As Object)
		Dim dirtyObjects = DCEngine.Storage.ToAddDirtyObjects(instance)
		Save(dirtyObjects)
	End Sub

	Public Sub SaveAsDelete(instance As Object)
		Dim dirtyObjects = DCEngine.Storage.ToDeleteDirtyObjects(instance)
		Save(dirtyObjects)
	End Sub

	Public Sub Save(storage As DCEngine.Storage, instance As Object)
		If storage Is Nothing Then
			Throw New ArgumentNullException("storage")
		End If

		Save(storage.ToDirtyObjects(instance))
	End Sub

	Public Sub Save(ds As IEnumerable(Of DCEngine.DirtyObject))
		If ds Is Nothing Then
			Throw New ArgumentNullException("ds")
		End If

		For Each d In ds
			' addInstance stays Nothing for updates and deletes, which makes the loop skip the
			' auto-number step below.
			Dim addInstance As DCEngine.AddDirtyObject = Nothing

			Dim cmd As System.Data.IDbCommand = Nothing
			Select Case d.DirtyType
				Case DCEngine.DirtyTypes.Add
					addInstance = DirectCast(d, DCEngine.AddDirtyObject)
					' The custom key must be written into the instance before the INSERT is built,
					' because BuildInsertCommand reads property values into parameters.
					SetCustomKey(addInstance)
					cmd = BuildInsertCommand(addInstance)
					Exit Select
				Case DCEngine.DirtyTypes.Update
					cmd = BuildUpdateCommand(DirectCast(d, DCEngine.UpdateDirtyObject))
					Exit Select
				Case DCEngine.DirtyTypes.Delete
					cmd = BuildDeleteCommand(DirectCast(d, DCEngine.DeleteDirtyObject))
					Exit Select
			End Select

			' ExecuteNonQuery
			Dim resultCount As Integer
			Using cmd
				resultCount = cmd.WriteLog().ExecuteNonQuery()
			End Using

			' Validate
			If resultCount = 0 Then
				Throw New InvalidOperationException("他のユーザが更新しているため、保存に失敗しました。")
			End If
			' More than one affected row is accepted silently.
			If resultCount > 1 Then
				' Not throws...
			End If

			If addInstance Is Nothing Then
				Continue For
			End If
			' The auto-number value exists only after the INSERT has run, so it is read here on
			' the same transaction.
			SetAutoNumberKey(addInstance)
		Next d
	End Sub

	Private Sub SetCustomKey(c As DCEngine.AddDirtyObject)
		Dim key As CommandKeyAttribute
		For Each prop In c.KeyProperties
			key = prop.ToCommandKey()

			' Only keys marked Custom are filled before the insert; auto-number keys are handled
			' after it.
			If key Is Nothing OrElse Not key.KeyType = KeyTypes.Custom Then
				Continue For
			End If

			Dim keyValue As Object
			Using keyCommand = CreateCommand(key.CommandText)
				keyValue = keyCommand.WriteLog().ExecuteScalar()
			End Using

			' The scalar result is stored in the key property exactly as returned.
			prop.SetLiteralValue(c.Instance, keyValue)
		Next prop
	End Sub

	Private Sub SetAutoNumberKey(c As DCEngine.AddDirtyObject)
		Dim key As CommandKeyAttribute
		For Each prop In c.KeyProperties
			key = prop.ToCommandKey()

			If key Is Nothing OrElse Not key.KeyType = KeyTypes.AutoNumber Then
				Continue For
			End If

			Dim keyValue As Object
			Using keyCommand = CreateCommand(key.CommandText)
				keyValue = keyCommand.WriteLog().ExecuteScalar()
			End Using

			prop.SetLiteralValue(c.Instance, keyValue)
		Next prop
	End Sub

	Private Function BuildInsertCommand(c As DCEngine.AddDirtyObject) As System.Data.IDbCommand
		Dim cmd = CreateCommand()
		''' INSERT INTO [table-name] (name-1, name-2...)
		Dim sqlColumn = New System.Text.StringBuilder()
		''' VALUES(param-1, param-2...)
		Dim sqlValue = New System.Text.StringBuilder()

		Dim i As Integer = 0

		For Each p In c.DirtyProperties
			Dim key = p.ToCommandKey()

			' Auto-number columns are left out of the INSERT so the database generates their
			' values.
			If key IsNot Nothing AndAlso key.KeyType = KeyTypes.AutoNumber Then
				Continue For
			End If

			Dim literalName = p.LiteralName

			' ハードコード値
			If p.HasSystemValue AndAlso p.SystemValueAttribute.IsHardCode Then
				sqlColumn.AppendDelimiter(", ").Append(literalName)
				sqlValue.AppendDelimiter(", ").Append(p.SystemValueAttribute.HardCode)
				Continue For
			End If

			''' バインドする値。
			Dim literalValue = p.GetLiteralValueForInsert(c.Instance)
			''' パラメータ名
			Dim paramName = Me.ParameterPrefix & "V" & i
			''' パラメータ
			sqlColumn.AppendDelimiter(", ").Append(literalName)
			Dim param = cmd.AddParameter(paramName, literalValue)

			sqlValue.AppendDelimiter(", ").Append(param.ParameterName)

			i += 1
		Next p

		Dim entityName = c.InstanceType.ToEntityDefinition().EntityName

		''' INSERT INTO [table-name] (name-1, name-2...) VALUES(param-1, param-2...)
		cmd.CommandText = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", entityName, sqlColumn.ToString(), sqlValue.ToString())

		Return cmd
	End Function

	Private Function BuildUpdateCommand(c As DCEngine.UpdateDirtyObject) As IDbCommand
		Dim cmd = CreateCommand()
		'' UPDATE [table-name] SET literalName = param ..., WHERE literalName = param
		Dim sqlSet = New System.Text.StringBuilder()
		Dim i As Integer = 0

		' Only changed properties appear in SET, each holding the value it should now have.
		For Each p In c.DirtyPropertyArchives
			Dim literalName = p.PropertyInfo.LiteralName

			' ハードコード値
			If p.HasSystemValue AndAlso p.SystemValueAttribute.IsHardCode Then
				sqlSet.AppendDelimiter(", ").AppendFormat("{0} = {1}", literalName, p.SystemValueAttribute.HardCode)
				Continue For
			End If

			''' バインドする値
			Dim updateValue = p.GetLiteralValueForUpdate(c.Instance)
			''' パラメータ名
			Dim paramName = Me.ParameterPrefix & "V" & i

			''' UPDATE table-name SET literalName = param-1, ...
			Dim param = cmd.AddParameter(paramName, updateValue)
			sqlSet.AppendDelimiter(", ").AppendFormat("{0} = {1}", literalName, param.ParameterName)

			i += 1
		Next p

		Dim whereBuilder = New System.Text.StringBuilder()
		Dim w As Integer = 0
		' The WHERE clause joins the key entries with every version-key property, bound to
		' archived (originally loaded) values, so the row must still hold those values. Union
		' drops pairs equal to ones already present. The W names never clash with SET's V names,
		' e.g. "SET Name = @V0 WHERE Id = @W0 AND Ver = @W1".
		For Each it In c.KeyDictionay.Union((From d In c.DirtyPropertyArchives Where d.HasSystemValue AndAlso d.SystemValueAttribute.IsVersionKey Select New KeyValuePair(Of String, DCEngine.LiteralPropertyArchive)(d.PropertyInfo.LiteralName, d)))
			Dim literalName = it.Key
			Dim constraintObject = it.Value.ArchivedValue
			''' パラメータ名
			Dim paramName = Me.ParameterPrefix & "W" & w
			''' パラメータ
			Dim constraintParam = cmd.AddParameter(paramName, constraintObject)

			whereBuilder.AppendDelimiter(" AND ").AppendFormat("{0} = {1}", literalName, constraintParam.ParameterName)
			w += 1
		Next it

		Dim entityName = c.InstanceType.ToEntityDefinition().EntityName

		'' UPDATE [table-name] SET literalName = param ..., WHERE literalName = param AND literalName = param
		cmd.CommandText = String.Format("UPDATE {0} SET {1} WHERE {2}", entityName, sqlSet.ToString(), whereBuilder.ToString())

		Return cmd
	End Function

	Private Function BuildDeleteCommand(c As DCEngine.DeleteDirtyObject) As IDbCommand
		Dim cmd = CreateCommand()

		'' DELETE FROM [table-name] WHERE literalName = param AND literalName = param
		Dim whereBuilder = New System.Text.StringBuilder()
		Dim w As Integer = 0
		' A delete matches only on archived key values, so the row is found by the key it was
		' loaded with.
		For Each it In c.KeyDictionay
			Dim literalName = it.Key
			Dim constraintObject = it.Value.ArchivedValue
			''' パラメータ名
			Dim paramName = Me.ParameterPrefix & "W" & w
			''' パラメータ
			Dim constraintParam = cmd.AddParameter(paramName, constraintObject)
			whereBuilder.AppendDelimiter(" AND ").AppendFormat("{0} = {1}", literalName, constraintParam.ParameterName)
			w += 1
		Next it

		Dim entityName = c.InstanceType.ToEntityDefinition().EntityName

		cmd.CommandText = String.Format("DELETE FROM {0} WHERE {1}", entityName, whereBuilder.ToString())

		Return cmd
	End Function

#End Region

#End Region

End Class
