' Creates SQL Server tables from entity types. For each type it gets the entity definition and
' renders a script that drops any user table with the same name and creates it again. That script
' is then run on the given connection. Column text maps each literal property's CLR type to a SQL
' Server type, adds NULL or NOT NULL, and marks auto-number keys as IDENTITY. Key properties
' become a named primary-key constraint. Because of the DROP, any data already in an existing
' table is lost.
Imports System.Text
Imports System.Xml.Linq

Namespace SqlServer
	Public NotInheritable Class TableCreater
		Private Sub New()
		End Sub
		Public Shared Sub Execute(cn As System.Data.IDbConnection, tableTargetType As System.Type)
			' The single-type overload wraps the type in a one-element array.
			Execute(cn, New Type() {tableTargetType})
		End Sub
		Public Shared Sub Execute(cn As System.Data.IDbConnection, tableTargetTypes As IEnumerable(Of Type))
			'Argument Check
			If cn Is Nothing Then
				Throw New ArgumentNullException("cn")
			End If
			If tableTargetTypes Is Nothing Then
				Throw New ArgumentNullException("tableTargetTypes")
			End If

			Dim entity As DCEngine.EntityDefinition
			' Each type runs as its own command with no transaction, so if one fails the tables
			' already created stay in place.
			For Each t In tableTargetTypes
				' Type to Entity
				entity = t.ToEntityDefinition()

				' Entity to CommandText
				Using cmd = cn.CreateCommand()
					cmd.CommandText = ToCommandText(entity)
					' An empty script means the entity has no columns, so that type is skipped.
					If String.IsNullOrEmpty(cmd.CommandText) Then
						Continue For
					End If

					' Execute NonQuery
					cmd.WriteLog().ExecuteNonQuery()
				End Using
			Next t
		End Sub

		Private Shared Function ToCommandText(def As DCEngine.EntityDefinition) As String
			' The XML literal's CDATA holds the two-statement script. {0} is the table name and
			' {1} is the column and key list; xtype 'U' restricts the existence check to user
			' tables.
			Dim template = <s><![CDATA[
IF EXISTS (SELECT * FROM sysobjects WHERE name='{0}' AND xtype='U') DROP TABLE {0};
CREATE TABLE {0} ({1});
]]></s>.Value.Trim()

			Dim entityName = def.EntityName

			Dim sqlColumn = New StringBuilder()
			sqlColumn.Append(ToColumText(def))

			If Not (sqlColumn.Any()) Then
				Return String.Empty
			End If

			Dim primaryKeyText = ToPKeyText(def)
			If Not String.IsNullOrEmpty(primaryKeyText) Then
				' The key constraint follows the column list, e.g. "Id int NOT NULL IDENTITY(1,
				' 1), Name nvarchar(200) NULL" followed by ",CONSTRAINT PK_Items PRIMARY KEY(Id)".
				sqlColumn.AppendDelimiter(",").Append(primaryKeyText)
			End If

			Return String.Format(template, entityName, sqlColumn.ToString())
		End Function

		Private Shared Function ToColumText(def As DCEngine.EntityDefinition) As String
			Dim sql = New StringBuilder()

			Dim col As CommandKeyAttribute
			For Each prop In def.LiteralProperties
				Dim literalType = ToColumnType(prop.LiteralPropertyType)
				Dim nullable = If(prop.IsNullable(), "NULL", "NOT NULL")
				''' [literalName] [int] NOT NULL, AutoNumber
				sql.AppendDelimiter(", ").AppendFormat("{0} {1} {2}", prop.LiteralName, literalType, nullable)
				''' AutoNumber
				col = CType(prop.GetCustomAttributes(GetType(CommandKeyAttribute), False).FirstOrDefault(), CommandKeyAttribute)
				If col IsNot Nothing AndAlso col.KeyType = KeyTypes.AutoNumber Then
					' IDENTITY(1, 1) comes after the nullability, so numbering starts at 1 and
					' steps by 1.
					sql.AppendFormat(" IDENTITY(1, 1)")
				End If
			Next prop

			Return sql.ToString()
		End Function

		Private Shared Function ToPKeyText(def As DCEngine.EntityDefinition) As String
			Dim entityName = def.EntityName

			Dim sqlKeys = New StringBuilder()
			For Each prop In def.KeyProperties
				''' [literalName], ...
				sqlKeys.AppendDelimiter(", ").Append(prop.LiteralName)
			Next prop

			If Not (sqlKeys.Any()) Then
				Return String.Empty
			End If

			''' CONSTRAINT PK_TableName PRIMARY KEY(KeyProperty, ...)
			Return String.Format("CONSTRAINT PK_{0} PRIMARY KEY({1})", entityName, sqlKeys.ToString())
		End Function

		''' <summary>
		''' Types must match exactly, and the first match wins. Enums map to int whatever their
		''' underlying type, strings are capped at 200 characters, and anything unlisted, such as
		''' Guid, becomes sql_variant.
		''' </summary>
		Private Shared Function ToColumnType(t As Type) As String
			If t.Equals(GetType(Boolean)) Then
				Return "bit"
			End If
			If t.Equals(GetType(Byte())) Then
				Return "image"
			End If
			If t.Equals(GetType(Char)) Then
				Return "nchar"
			End If
			If t.Equals(GetType(DateTime)) Then
				Return "datetime"
			End If
			If t.Equals(GetType(Decimal)) Then
				Return "decimal"
			End If
			If t.Equals(GetType(Double)) Then
				Return "float"
			End If
			If t.Equals(GetType(Integer)) OrElse t.IsEnum Then
				Return "int"
			End If
			If t.Equals(GetType(Long)) Then
				Return "bigint"
			End If
			If t.Equals(GetType(Short)) Then
				Return "smallint"
			End If
			If t.Equals(GetType(Single)) Then
				Return "real"
			End If
			If t.Equals(GetType(String)) Then
				Return "nvarchar(200)"
			End If

			Return "sql_variant"
		End Function
	End Class
End Namespace
