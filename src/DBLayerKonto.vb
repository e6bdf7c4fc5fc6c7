' Data access for accounts (T_FM_KONTEN), a tree of areas linked through KONTO_BEREICH_PARENT_UID
' (T_FM_KONTEN_BEREICH), and the many-to-many assignments between them
' (T_FM_KONTEN_BEREICH_ASSIGN). Reads go through ds.RunQuery. Inserts and the account update use
' InsertUpateManager, and the other writes build SQL text whose string values pass through
' SqlText. Every method catches its own exceptions and logs them. Functions then return Nothing or
' False, so callers must check the result instead of catching.
Imports ISH
Imports ISH.BLL
Imports ISH.XMLStructure
Public Class DBLayerKonto
	Public Shared Function GetKontoAlle(ByVal ds As ISHDataSource) As DataTable
		Try
			Dim strSQL As String = ""

			strSQL &= "select konto.*" & vbNewLine
			' The correlated subquery adds a cntZuw column per account, e.g. an account with three
			' assignment rows gets 3, one with none gets 0.
			strSQL &= ",(select COUNT(*) from T_FM_KONTEN_BEREICH_ASSIGN zuw where zuw.konto_uid = konto.KONTO_UID) cntZuw" & vbNewLine
			strSQL &= " from t_fm_konten konto " & vbNewLine
			strSQL &= " order by konto.konto_name" & vbNewLine

			Return ds.RunQuery(strSQL)
		Catch ex As Exception
			LogHandler.LogError(GetType(DBLayerKonto), "Fehler beim Auslesen der Kontos", ex)
			Return Nothing
		End Try
	End Function


	Public Shared Function UpdateKontodaten(ByVal ds As ISHDataSource, ByVal dr As DataRow) As Boolean
		Try
			Dim objUpdate As New InsertUpateManager(ds, "T_FM_KONTEN")

			' KONTO_NR is passed as the raw column object, while name and UID are converted with
			' ToString.
			objUpdate.AddDataParameter("KONTO_NR", dr("KONTO_NR"))
			objUpdate.AddDataParameter("KONTO_NAME", dr("KONTO_NAME").ToString())

			' Only the row whose KONTO_UID matches the row's UID is updated. True means no
			' exception occurred, not that a row changed.
			objUpdate.AddWhereParameter("KONTO_UID", dr("KONTO_UID").ToString())

			objUpdate.PerformUpdate()
			Return True
		Catch ex As Exception
			LogHandler.LogError(GetType(DBLayerKonto), "Fehler beim Ändern der Kontodaten", ex)
			Return False
		End Try
	End Function
	''' <summary>
	''' A new account starts with its name equal to its number, e.g. "4711" gives number and name
	''' "4711". No UID column is set here.
	''' </summary>
	Public Shared Function InsertKonto(ByVal ds As ISHDataSource, ByVal KontoNr As String) As Boolean
		Try
			Dim objAdd As New InsertUpateManager(ds, "T_FM_KONTEN")

			objAdd.AddDataParameter("konto_nr", KontoNr)
			objAdd.AddDataParameter("konto_name", KontoNr)

			objAdd.PerformInsert()

			Return True
		Catch ex As Exception
			LogHandler.LogError(GetType(DBLayerKonto), "Fehler beim Einfügen eines Kontos", ex)
			Return False
		End Try
	End Function

	''' <summary>
	''' Removes the account row first, then every assignment that refers to it, as two separate
	''' statements.
	''' </summary>
	Public Shared Function DeleteKontoByKontoUID(ByVal ds As ISHDataSource, ByVal Konto_UID As String) As Boolean
		Try
			Dim strSQL As String = "delete from t_fm_konten where konto_uid='" & SqlText(Konto_UID) & "'"

			ds.ExcecuteNonQuery(strSQL)

			strSQL = "delete from T_FM_KONTEN_BEREICH_ASSIGN where konto_uid='" & SqlText(Konto_UID) & "'"
			ds.ExcecuteNonQuery(strSQL)

			Return True
		Catch ex As Exception
			LogHandler.LogError(GetType(DBLayerKonto), "Fehler beim Einfügen eines Kontos", ex)
			Return False
		End Try
	End Function

	Public Shared Function GetKontoBereiche(ByVal ds As ISHDataSource) As DataTable
		Try
			' Returns all areas as a flat list sorted by name. The tree is rebuilt by callers from
			' the parent UID column.
			Dim strSQL As String = "Select *  from t_fm_konten_bereich order by konto_bereich_name"

			Return ds.RunQuery(strSQL)
		Catch ex As Exception
			LogHandler.LogError(GetType(DBLayerKonto), "Fehler beim Auslesen der Bereiche", ex)
			Return Nothing
		End Try
	End Function

	Public Shared Function GetKontoBereicheZuweisungen(ByVal ds As ISHDataSource, KontoUID As String) As DataTable
		Try
			Dim strSQL As String = "Select * From T_FM_KONTEN_BEREICH_ASSIGN Where konto_uid ='" & SqlText(KontoUID) & "'"

			Return ds.RunQuery(strSQL)
		Catch ex As Exception
			LogHandler.LogError(GetType(DBLayerKonto), "Fehler beim Auslesen der Zuweisungen", ex)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' As a Sub, a failed insert is only logged, so the caller cannot detect it.
	''' </summary>
	Public Shared Sub InsertNeuenBereich(ByVal ds As ISHDataSource, ByVal Bereichname As String, ParentId As String)
		Try

			Dim ObjAdd As New InsertUpateManager(ds, "T_FM_KONTEN_BEREICH")

			ObjAdd.AddDataParameter("KONTO_BEREICH_NAME", Bereichname)
			ObjAdd.AddDataParameter("KONTO_BEREICH_PARENT_UID", ParentId)

			ObjAdd.PerformInsert()

		Catch ex As Exception
			LogHandler.LogError(GetType(DBLayerKonto), "Fehler beim Einfügen von eniem Bereich", ex)
		End Try
	End Sub

	''' <summary>
	''' Moves an area under another parent by rewriting its parent UID. The area's own UID and its
	''' assignments are unchanged.
	''' </summary>
	Public Shared Function SetNewBereichParentID(ByVal ds As ISHDataSource, ByVal newKontoParentID As String, KontoID As String) As Boolean
		Try
			Dim strSQL As String
			strSQL = "update T_FM_KONTEN_BEREICH Set KONTO_BEREICH_PARENT_UID='" & SqlText(newKontoParentID) & "' where KONTO_BEREICH_UID ='" & SqlText(KontoID) & "'"

			ds.ExcecuteNonQuery(strSQL)

			Return True
		Catch ex As Exception
			LogHandler.LogError(GetType(DBLayerKonto), "Fehler beim Speichern der Daten", ex)
			Return False
		End Try
	End Function


	''' <summary>
	''' Deletes the area and its assignments. Child areas that reference this UID as parent are left
	''' as they are.
	''' </summary>
	Public Shared Function DelBereichByBereichUID(ByVal ds As ISHDataSource, ByVal BereichUID As String) As Boolean
		Try
			Dim strSQL As String

			strSQL = "delete from T_FM_KONTEN_BEREICH where KONTO_BEREICH_UID='" & SqlText(BereichUID) & "'"
			ds.ExcecuteNonQuery(strSQL)

			strSQL = "delete from T_FM_KONTEN_BEREICH_ASSIGN where KONTO_BEREICH_UID='" & SqlText(BereichUID) & "'"
			ds.ExcecuteNonQuery(strSQL)

			Return True
		Catch ex As Exception
			LogHandler.LogError(GetType(DBLayerKonto), "Fehler beim Löschen der Daten", ex)
			Return False
		End Try
	End Function
	''' <summary>
	''' The same account and area pair can be inserted again by this method, since nothing here
	''' checks for an existing row.
	''' </summary>
	Public Shared Function InsertKontoBereichZuweisung(ByVal ds As ISHDataSource, ByVal KontoUID As String, KontoBereichUID As String) As Boolean
		Try
			Dim objAdd As New InsertUpateManager(ds, "T_FM_KONTEN_BEREICH_ASSIGN")

			objAdd.AddDataParameter("Konto_UID", KontoUID)
			objAdd.AddDataParameter("Konto_Bereich_UID", KontoBereichUID)
			objAdd.PerformInsert()

			Return True
		Catch ex As Exception
			LogHandler.LogError(GetType(DBLayerKonto), "Fehler beim Hinzufügen der Zuweisung", ex)
			Return False
		End Try
	End Function


	''' <summary>
	''' Deletes only rows matching both UIDs, so other assignments of the account or area remain.
	''' </summary>
	Public Shared Function DeletetKontoBereichZuweisung(ByVal ds As ISHDataSource, ByVal KontoUID As String, KontoBereichUID As String) As Boolean
		Try
			Dim strSQL As String = "delete from T_FM_KONTEN_BEREICH_ASSIGN" & vbNewLine
			strSQL &= "where konto_uid='" & SqlText(KontoUID) & "'" & vbNewLine
			strSQL &= "and konto_bereich_uid='" & SqlText(KontoBereichUID) & "'" & vbNewLine
			ds.ExcecuteNonQuery(strSQL)


			Return True

		Catch ex As Exception
			LogHandler.LogError(GetType(DBLayerKonto), "Fehler beim Löschen der Zuweisung", ex)
			Return False
		End Try
	End Function

	''' <summary>
	''' Doubles single quotes so the value stays inside its SQL string literal, e.g. O'Brien becomes
	''' O''Brien. Nothing is turned into an empty string instead of throwing.
	''' </summary>
	Private Shared Function SqlText(ByVal value As String) As String
		If value Is Nothing Then Return ""
		Return value.Replace("'", "''")
	End Function

End Class
