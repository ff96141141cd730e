' Collects the event actions linked to one transaction-settings record from the shared DataSet
' `Common.ds`. `Populate` calls the `Populate` method of the command, map, email and video join
' classes for the settings ID. `GetTransactionSettingsEventActions` calls `Populate` first, then
' runs four identical joins of an action table with its link table, filtered to that ID. It wraps
' each matching row in an action object bound to the settings and returns them in one collection,
' ordered command, map, email, video.
Namespace DAL
Friend Class TransactionSettingsEventActions

	Public Shared Sub Populate(ByVal transactionSettingsID As Guid)
				
		' Both `False` flags are passed through to each join class unchanged, so the four loads
		' are made the same way.
		JoinTransactionSettingsCommandActions.Populate(transactionSettingsID, False, False)
		JoinTransactionSettingsMapActions.Populate(transactionSettingsID, False, False)
		JoinTransactionSettingsEmailActions.Populate(transactionSettingsID, False, False)
        JoinTransactionSettingsVideoActions.Populate(transactionSettingsID, False, False)
	End Sub
		
	''' <summary>
	''' Builds a new collection on every call, so callers never share the returned list, and it is
	''' empty when no link row matches the settings ID.
	''' </summary>
	Public Shared Function GetTransactionSettingsEventActions(ByVal transactionSettings As Global.Valvivio.TransactionSettings) As ObjectModel.ObservableCollection(Of EventAction)
		
		'call the Populate method to fill all the necessary dataTables        
        TransactionSettingsEventActions.Populate(transactionSettings.ID)
		
		'create a new collection which is going to be returned
		Dim transactionEventActions As New ObjectModel.ObservableCollection(Of EventAction)
		'CommandActions
		If Common.ds.Tables("CommandAction").Columns.Count <> 0 AndAlso Common.ds.Tables("TransactionSettingsCommandActions").Columns.Count <> 0 Then

            ' The column check above skips this join when either table has no schema, because
            ' reading `commandRow("ID")` on a column-less table would throw. `Object.Equals`
            ' compares the boxed cell with the `Guid`, returning `False` for `DBNull` instead of
            ' failing.
            For Each commandAction As Global.Valvivio.CommandAction In From commandRow In Common.ds.Tables("CommandAction")
                                                  Join tsCommandRow In Common.ds.Tables("TransactionSettingsCommandActions")
                                                    On commandRow("ID") Equals tsCommandRow("CommandAction_ID")
                                                  Where Object.Equals(tsCommandRow("TransactionSettings_ID"), transactionSettings.ID)
                                                  Select New Global.Valvivio.CommandAction(commandRow, transactionSettings)

                ' The join is inner and yields one item per link row, so an action linked twice to
                ' the same settings is added twice.
                transactionEventActions.Add(commandAction)
            Next

        End If
		'MapActions
		If Common.ds.Tables("MapAction").Columns.Count <> 0 AndAlso Common.ds.Tables("TransactionSettingsMapActions").Columns.Count <> 0 Then
			
			' Same pattern as the command join, reading `MapAction_ID` from the map link table.
			For Each mapAction As Global.Valvivio.MapAction In From mapRow In Common.ds.Tables("MapAction")
			                                    Join tsMapRow In Common.ds.Tables("TransactionSettingsMapActions")
			                                    	On mapRow("ID") Equals tsMapRow("MapAction_ID")
			                                    Where Object.Equals(tsMapRow("TransactionSettings_ID"), transactionSettings.ID)
			                                    Select New Global.Valvivio.MapAction(mapRow, transactionSettings)
				
				transactionEventActions.Add(mapAction)
			Next
		
		End If
        'EmailActions
        If Common.ds.Tables("EmailAction").Columns.Count <> 0 AndAlso Common.ds.Tables("TransactionSettingsEmailActions").Columns.Count <> 0 Then

            ' Same pattern, joined on `EmailAction_ID`.
            For Each emailAction As Global.Valvivio.EmailAction In From emailRow In Common.ds.Tables("EmailAction")
                                                   Join tsEmailRow In Common.ds.Tables("TransactionSettingsEmailActions")
                                                     On emailRow("ID") Equals tsEmailRow("EmailAction_ID")
                                                   Where Object.Equals(tsEmailRow("TransactionSettings_ID"), transactionSettings.ID)
                                                   Select New Global.Valvivio.EmailAction(emailRow, transactionSettings)

                transactionEventActions.Add(emailAction)
            Next

        End If
        'VideoActions
        If Common.ds.Tables("VideoAction").Columns.Count <> 0 AndAlso Common.ds.Tables("TransactionSettingsVideoActions").Columns.Count <> 0 Then

        	' Same pattern, joined on `VideoAction_ID`; these come last in the returned order.
        	For Each videoAction As Global.Valvivio.VideoAction In From videoRow In Common.ds.Tables("VideoAction")
				                                    Join tsVideoRow In Common.ds.Tables("TransactionSettingsVideoActions")
				                                    	On videoRow("ID") Equals tsVideoRow("VideoAction_ID")
				                                    Where Object.Equals(tsVideoRow("TransactionSettings_ID"), transactionSettings.ID)
				                                    Select New Global.Valvivio.VideoAction(videoRow, transactionSettings)
				
            	transactionEventActions.Add(videoAction)
        	Next

        End If

		Return transactionEventActions
		
	End Function

End Class
End Namespace
