''' <summary>
''' Each lookup builds its own ResourceManager from the simple name of this assembly, so the
''' resource base names are "&lt;assembly&gt;.SQL", "&lt;assembly&gt;.Errors" and
''' "&lt;assembly&gt;.&lt;culture&gt;".
''' </summary>
Friend Class ResCode

	''' <summary>
	''' looks in the resource file for the required sql statement or returns nothing if it cannot find it
	''' </summary>
	''' <param name="sIdentifier">the identifier of the sql statement required</param>
	''' <param name="sValues">An array to correspond to string values in the sql statement marked by %01 thru to %nn</param>
	''' <returns>The replaced values for the sIdentifier resource, an empty string otherwise</returns>
	Friend Shared Function GetSQLStatement(sIdentifier As String, ParamArray sValues() As String) As String

		If String.IsNullOrEmpty(sIdentifier) Then
			Return ""
		End If

		Dim sEntryAssemblyName As String = ""
		Try
			sEntryAssemblyName = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
			' This keeps the text before the first comma, which is the simple assembly name.
			sEntryAssemblyName = sEntryAssemblyName.Substring(0, sEntryAssemblyName.IndexOf(","))
		Catch ex As Exception

		End Try

		If String.IsNullOrEmpty(sEntryAssemblyName) Then
			Return ""
		End If

		Dim thisMan As System.Resources.ResourceManager
		Try
			thisMan = New System.Resources.ResourceManager(sEntryAssemblyName & ".SQL", System.Reflection.Assembly.GetExecutingAssembly)
		Catch ex As Exception
			Return ""
		End Try

		Dim thisString As String
		Try
			thisString = thisMan.GetString(sIdentifier)
		Catch ex As Exception
			' The constructor above does not read the resource, so a missing resource only fails
			' here.
			Return ""
		End Try
		If thisString Is Nothing Then Return ""

		Dim iLen As Integer = sValues.Length
		Dim iIndex As Integer
		Dim sValue As String
		' Placeholders are replaced from the highest number down. Text inserted for a higher
		' number is still scanned by the lower-numbered replacements that follow.
		For iIndex = iLen To 1 Step -1
			sValue = sValues(iIndex - 1)
			' A Nothing value becomes an empty string, so its placeholder is removed.
			If String.IsNullOrEmpty(sValue) Then
				sValue = ""
			End If
			' For example, O'Brien becomes O''Brien so it fits inside a quoted SQL literal.
			sValue = sValue.Replace("'", "''") ' insert quotes necessary for strings being sql updated
			' Only two digits are kept, so index 3 gives "%03" and index 12 gives "%12".
			Dim sIndex As String = Right("00" & iIndex.ToString, 2)
			thisString = thisString.Replace("%" & sIndex, sValue)
		Next iIndex

		Return thisString
	End Function

	''' <summary>
	''' looks in the resource file for the supplied identifier and if found returns the error text.
	''' if sValues contains values then replaces %nn with those values in the returned resource
	''' </summary>
	''' <param name="sIdentifier">The resource identifier e.g. XXB</param>
	''' <param name="sValues">an array of values to be substituted for %01 - %nn in the resource</param>
	Friend Shared Function GetError(sIdentifier As String, ParamArray sValues() As String) As String
		If String.IsNullOrEmpty(sIdentifier) Then
			Return ""
		End If

		Dim sEntryAssemblyName As String = ""
		Try
			sEntryAssemblyName = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
			sEntryAssemblyName = sEntryAssemblyName.Substring(0, sEntryAssemblyName.IndexOf(","))
		Catch ex As Exception

		End Try

		If String.IsNullOrEmpty(sEntryAssemblyName) Then
			Return ""
		End If

		Dim thisMan As System.Resources.ResourceManager
		Try
			thisMan = New System.Resources.ResourceManager(sEntryAssemblyName & ".Errors", System.Reflection.Assembly.GetExecutingAssembly)
		Catch ex As Exception
			Return ""
		End Try

		Dim thisString As String
		Try
			thisString = thisMan.GetString(sIdentifier)
		Catch ex As Exception
			Return ""
		End Try
		If thisString Is Nothing Then Return ""

		Dim iLen As Integer = sValues.Length
		Dim iIndex As Integer
		Dim sValue As String
		For iIndex = iLen To 1 Step -1
			sValue = sValues(iIndex - 1)
			If String.IsNullOrEmpty(sValue) Then
				sValue = ""
			End If
			sValue = sValue.Replace("'", "''") ' insert quotes necessary for strings being sql updated
			Dim sIndex As String = Right("00" & iIndex.ToString, 2)
			thisString = thisString.Replace("%" & sIndex, sValue)
		Next iIndex

		Return thisString
	End Function

	''' <summary>
	''' Retrieves the required resource from the resource file
	''' </summary>
	Public Shared Function GetResourceString(sIdentifier As String, ParamArray sValues() As String) As String
		If String.IsNullOrEmpty(sIdentifier) Then
			Return ""
		End If

		Dim sEntryAssemblyName As String = ""
		Try
			sEntryAssemblyName = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
			sEntryAssemblyName = sEntryAssemblyName.Substring(0, sEntryAssemblyName.IndexOf(","))
		Catch ex As Exception

		End Try

		If String.IsNullOrEmpty(sEntryAssemblyName) Then
			Return ""
		End If

		Dim thisMan As System.Resources.ResourceManager
		Try
			' The culture name is part of the base name, so en-GB needs its own embedded resource
			' named "<assembly>.en-GB". When that resource is absent, or lacks the identifier, the
			' en-IE resource is read instead.
			thisMan = New System.Resources.ResourceManager(sEntryAssemblyName & "." & System.Globalization.CultureInfo.CurrentCulture.Name, System.Reflection.Assembly.GetExecutingAssembly)
		Catch ex As Exception
			Try
				thisMan = New System.Resources.ResourceManager(sEntryAssemblyName & ".en-IE", System.Reflection.Assembly.GetExecutingAssembly)
			Catch ex2 As Exception
				Return ""
			End Try
		End Try

		Dim thisString As String
		Try
			thisString = thisMan.GetString(sIdentifier)
			If thisString Is Nothing Then Throw New System.Resources.MissingManifestResourceException(sIdentifier)
		Catch ex As Exception
			Try
				thisMan = New System.Resources.ResourceManager(sEntryAssemblyName & ".en-IE", System.Reflection.Assembly.GetExecutingAssembly)
				Try
					thisString = thisMan.GetString(sIdentifier)
				Catch ex2 As Exception
					Return ""
				End Try

			Catch ex1 As Exception
				Return ""
			End Try
		End Try
		If thisString Is Nothing Then Return ""

		Dim iLen As Integer = sValues.Length
		Dim iIndex As Integer
		Dim sValue As String
		For iIndex = iLen To 1 Step -1
			' Unlike the SQL and error lookups, values are inserted here with quotes left as they
			' are.
			sValue = sValues(iIndex - 1)
			If String.IsNullOrEmpty(sValue) Then
				sValue = ""
			End If
			Dim sIndex As String = Right("00" & iIndex.ToString, 2)
			thisString = thisString.Replace("%" & sIndex, sValue)
		Next iIndex

		Return thisString
	End Function
End Class
