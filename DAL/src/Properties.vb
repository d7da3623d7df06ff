' Keeps module-wide state for the data layer: a cached connection string, plus the current user id
' and app. When the cache is empty, the getter first copies Connection.MasterConnectionString,
' then reruns InitializeMasterConnection, and throws if the cache is still empty.
Imports SqlUsers

Public Module Properties
	Private _slbeConnectionString As String
	Public Property SlbeConnectionString As String
		Get
			' Fast path: any non-empty value is returned without touching Connection.
			If Not String.IsNullOrEmpty(_slbeConnectionString) Then Return _slbeConnectionString

			'--------------------------------------------------------------------------------------------------------
			'			Self-heal: _slbeConnectionString is empty. If MasterConnectionString is still populated,
			'			use it as SlbeConnectionString; otherwise re-read ixmenex.json. Each recovery is logged.
			'--------------------------------------------------------------------------------------------------------
			Try
				If Not String.IsNullOrEmpty(Connection.MasterConnectionString) Then
					_slbeConnectionString = Connection.MasterConnectionString
					Logging.LogMessage($"SlbeConnectionString was empty - restored from MasterConnectionString at {Now:HH:mm:ss}")
				End If
			Catch ex As Exception
				Logging.LogException(ex, "SlbeConnectionString self-heal (MasterConnectionString) failed")
			End Try

			' Runs only if the copy above left the cache empty, including when reading
			' MasterConnectionString threw.
			If String.IsNullOrEmpty(_slbeConnectionString) Then
				Try
					Connection.InitializeMasterConnection()
					Logging.LogMessage($"SlbeConnectionString was empty - reloaded from ixmenex.json at {Now:HH:mm:ss}")
				Catch ex As Exception
					Logging.LogException(ex, "SlbeConnectionString self-heal (ixmenex.json) failed")
				End Try
			End If

			' Both recovery steps log and swallow their exceptions, so this is the only place the
			' getter fails, with InvalidOperationException rather than a null string.
			If String.IsNullOrEmpty(_slbeConnectionString) Then
				Throw New InvalidOperationException(
					"SlbeConnectionString is empty and self-heal failed. " &
					$"MasterConnectionString empty: {String.IsNullOrEmpty(Connection.MasterConnectionString)}. " &
					"Check ixmenex.json and SQL connectivity.")
			End If

			Return _slbeConnectionString
		End Get
		Set(value As String)
			' Null/empty assignments are refused and the cached value is preserved,
			' and every such attempt is logged.
			If String.IsNullOrEmpty(value) Then
				Logging.LogMessage($"Ignored attempt to set SlbeConnectionString to null/empty at {Now:HH:mm:ss} (current value {If(String.IsNullOrEmpty(_slbeConnectionString), "also empty", "preserved")})")
				Return
			End If
			_slbeConnectionString = value
		End Set
	End Property

	''' <summary>
	''' Plain auto-property with no checks; it reads Guid.Empty until assigned.
	''' </summary>
	Public Property CurrentUserId As Guid
	Public Property CurrentApp As SlApps
End Module
