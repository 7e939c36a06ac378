' Keeps donation records and their per-record history in one local SQLite file, and writes a
' plain-text log next to it. Every method goes through the shared `DataSource` connection or a
' connection passed in as `ds`. All SQL runs through `ExecuteNonQuery` and `RunQuery`. `CreateDb`
' builds the base tables. `UpadteTable` then adds later columns, so it has to run before any
' method that writes `REFNR`, `COMMENT`, `BMFCHECK*` or the test flags. A record moves through
' stages: `GetSpendenForvPK` selects rows awaiting `vbPK`, `SpendeSetvbPK`/`SpendeSetvbPKError`
' store the outcome, `GetSpendenForFreigabe` selects rows that have a `vbPK`, and
' `SpendeFreigegeben`/`SpendeFreigegebenError` finish them; each of those four writers also adds a
' `Log` row.
Imports System.Data.SQLite

Public Class DBLayer
    ''' <summary>
    ''' A relative file name, so the database is opened or created in the process's current working
    ''' directory.
    ''' </summary>
    Public Const SQLiteFile As String = "Spenden.sqlite"
    Public Const SpendenTable As String = "Spenden"
    Public Const LogTable As String = "Log"
    ''' <summary>
    ''' `TypeBMI` and `TypeBMF` are stored in `Log.TYPE`. `GetSpenden` filters on the same literals
    ''' 'BMI' and 'BMF' written directly into its SQL, so changing a constant here would leave the
    ''' tooltips empty for new entries.
    ''' </summary>
    Public Const TypeBMI As String = "BMI"
    Public Const TypeBMF As String = "BMF"
    Public Const LogFile As String = "Log.log"

    ''' <summary>
    ''' One connection cached for the whole process and handed out by `DataSource`; nothing in this
    ''' class closes or disposes it.
    ''' </summary>
    Private Shared m_DataSource As SQLiteConnection

    Enum LogType
        Info
        [Error]
    End Enum

    ''' <summary>
    ''' Base schema only. `REFNR`, `COMMENT`, `BMFCHECK`, `BMFCHECKERROR`, `BMITEST` and `BMFTEST`
    ''' are added later by `UpadteTable`, and `InsertUpdateSpenden` already writes `COMMENT`. SQLite
    ''' accepts the bracketed type names and derives column affinity from them.
    ''' </summary>
    Public Shared ReadOnly Property CreateSpendenTableScript() As String
        Get
            Return "CREATE TABLE [Spenden](" & vbCrLf &
                "[UID] [uniqueidentifier] NOT NULL PRIMARY KEY," & vbCrLf &
                "[NR] [int] NOT NULL," & vbCrLf &
                "[TITEL] [nvarchar](2000) NULL," & vbCrLf &
                "[VORNAME] [nvarchar](2000) NULL," & vbCrLf &
                "[NACHNAME] [nvarchar](2000) NULL," & vbCrLf &
                "[SEX] [nvarchar](2000) NULL," & vbCrLf &
                "[GEB_DATUM] [datetime] NULL," & vbCrLf &
                "[GEB_ORT] [nvarchar](2000) NULL," & vbCrLf &
                "[GEB_NAME] [nvarchar](2000) NULL," & vbCrLf &
                "[STAAT] [nvarchar](2000) NULL," & vbCrLf &
                "[ADRESSE_STAAT] [nvarchar](2000) NULL," & vbCrLf &
                "[PLZ] [nvarchar](2000) NULL," & vbCrLf &
                "[ORT] [nvarchar](2000) NULL," & vbCrLf &
                "[STRASSE] [nvarchar](2000) NULL," & vbCrLf &
                "[HAUS_NR] [nvarchar](2000) NULL," & vbCrLf &
                "[DELETED] [bit] NOT NULL DEFAULT 0," & vbCrLf &
                "[DURCHGEFUEHRT] [bit] NOT NULL DEFAULT 0," & vbCrLf &
                "[SPENDE] [Real] NULL," & vbCrLf &
                "[vbPK] [nvarchar](2000) NULL," & vbCrLf &
                "[SPENDENJAHR] [int] NOT NULL," & vbCrLf &
                "[GEMEINDE] [nvarchar](2000) NULL," & vbCrLf &
                "[VBPKERROR] [nvarchar](2000) NULL," & vbCrLf &
                "[ERROR] [nvarchar](2000) NULL," & vbCrLf &
                "[MessageRefID] [uniqueidentifier] NULL," & vbCrLf &
                "[CRDAT] [datetime] NULL)" & vbCrLf
        End Get
    End Property

    ''' <summary>
    ''' One row per processing attempt, linked to a record through `SPENDEUID` = `Spenden.UID`;
    ''' there is no foreign key, so rows remain after a record is soft-deleted.
    ''' </summary>
    Public Shared ReadOnly Property CreateLogTableScript() As String
        Get
            Return "CREATE TABLE [Log](" & vbCrLf &
                "[UID] [uniqueidentifier] NOT NULL PRIMARY KEY," & vbCrLf &
                "[SPENDEUID] [uniqueidentifier] NOT NULL," & vbCrLf &
                "[TYPE] [nvarchar](2000) NULL," & vbCrLf &
                "[STATUS] [nvarchar](2000) NULL," & vbCrLf &
                "[SUCCESS] [bit] NOT NULL DEFAULT 0," & vbCrLf &
                "[MessageRefID] [uniqueidentifier] NULL," & vbCrLf &
                "[CRDAT] [datetime] NULL)" & vbCrLf
        End Get
    End Property

    ''' <summary>
    ''' A new connection is created only when none exists or the cached one is `Closed`; otherwise
    ''' every caller gets the same open instance.
    ''' </summary>
    Public Shared ReadOnly Property DataSource As SQLiteConnection
        Get
            If (m_DataSource Is Nothing OrElse m_DataSource.State = ConnectionState.Closed) Then

                m_DataSource = New SQLiteConnection("Data Source=" & SQLiteFile & ";Version=3;")
                m_DataSource.Open()
            End If

            Return m_DataSource
        End Get
    End Property

    ''' <summary>
    ''' Returns every record plus two computed text columns, `BMIToolTip` and `BMFToolTip`. Each one
    ''' joins that record's `Log` entries of one type, one entry per line separated by char(10), in
    ''' the form "dd.mm.yyyy hh:mm:ss - Erfolg" or "- Fehler" depending on `SUCCESS`. A record with
    ''' no matching log rows gets NULL there.
    ''' </summary>
    Public Shared Function GetSpenden(ds As SQLiteConnection, Optional showDeleted As Boolean = False) As DataTable
        Dim strSQL As String = "select *," & vbCrLf
        strSQL += "(SELECT group_concat(strftime('%d.%m.%Y', CRDAT) || ' ' || strftime('%H:%M:%S', CRDAT) || ' - ' || (case when success = 1 then 'Erfolg' else 'Fehler' end), char(10)) As ToolTip " & vbCrLf
        strSQL += "From Log " & vbCrLf
        strSQL += "where [TYPE] = 'BMI' and [SPENDEUID] = s.UID" & vbCrLf
        strSQL += "order by [CRDAT] desc" & vbCrLf
        strSQL += ") as BMIToolTip," & vbCrLf
        strSQL += "(SELECT group_concat(strftime('%d.%m.%Y', CRDAT) || ' ' || strftime('%H:%M:%S', CRDAT) || ' - ' || (case when success = 1 then 'Erfolg' else 'Fehler' end), char(10)) As ToolTip " & vbCrLf
        strSQL += "From Log " & vbCrLf
        strSQL += "where [TYPE] = 'BMF' and [SPENDEUID] = s.UID" & vbCrLf
        strSQL += "order by [CRDAT] desc" & vbCrLf
        strSQL += ") as BMFToolTip" & vbCrLf
        strSQL += "from Spenden as s" & vbCrLf
        ' By default soft-deleted rows, which `DeleteSpende` marks with `DELETED`=1, are left out;
        ' passing `showDeleted` True returns them too.
        If Not showDeleted Then
            strSQL += "where DELETED = 0" & vbCrLf
        End If
        strSQL += "order by CRDAT desc" & vbCrLf
        Return RunQuery(ds, strSQL)
    End Function

    ''' <summary>
    ''' Rows still waiting for a `vbPK`: not deleted, not completed, `vbPK` NULL or empty, and both
    ''' first and last name present. `ifnull(x,'')` makes NULL and '' count the same. A constant 0
    ''' column named `DOUBLE` is appended to each row.
    ''' </summary>
    Public Shared Function GetSpendenForvPK(ds As SQLiteConnection) As DataTable
        Dim strSQL As String = "select *, 0 as DOUBLE from Spenden" & vbCrLf
        strSQL += "where DELETED = 0 and DURCHGEFUEHRT = 0 and ifnull(vbPK,'') = ''" & vbCrLf
        strSQL += "and ifnull(VORNAME,'') <> '' and ifnull(NACHNAME,'') <> ''"
        Return RunQuery(ds, strSQL)
    End Function

    ''' <summary>
    ''' Rows that have a `vbPK` but are not yet completed. This set is disjoint from
    ''' `GetSpendenForvPK`, so `SpendeSetvbPK` moves a row from that set into this one.
    ''' </summary>
    Public Shared Function GetSpendenForFreigabe(ds As SQLiteConnection) As DataTable
        Dim strSQL As String = "select *, 0 as DOUBLE from Spenden" & vbCrLf
        strSQL += "where DELETED = 0 and DURCHGEFUEHRT = 0 and ifnull(vbPK,'') <> ''"
        Return RunQuery(ds, strSQL)
    End Function

    ''' <summary>
    ''' Acts only when the file is missing; an existing database is left untouched here.
    ''' `CreateFile` makes an empty file, and the first use of `DataSource` opens it for the two
    ''' `CREATE` statements.
    ''' </summary>
    Public Shared Sub CreateDb()
        If Not IO.File.Exists(SQLiteFile) Then

            SQLiteConnection.CreateFile(SQLiteFile)
            ExecuteNonQuery(DataSource, CreateSpendenTableScript)
            ExecuteNonQuery(DataSource, CreateLogTableScript)
        End If
    End Sub

    ''' <summary>
    ''' `uid` is ByRef. `Guid.Empty` means insert, and the newly generated id is passed back to the
    ''' caller; any other value updates the row with that id. Returns True when at least one row was
    ''' affected, so an update for an unknown id returns False.
    ''' </summary>
    Public Shared Function InsertUpdateSpenden(ds As SQLiteConnection, ByRef uid As Guid, titel As String, vorname As String, nachname As String,
                                               gebDatum As DateTime, gebOrt As String, gebName As String, sex As String, staat As String,
                                               adresseStaat As String, plz As String, ort As String, strasse As String, hausNr As String, spende As Double,
                                               spendenJahr As Integer, gemeinde As String, comment As String) As Boolean
        Dim strSQL As String = ""

        Dim params As New List(Of SQLiteParameter)
        params.Add(New SQLiteParameter("@TITEL", titel))
        params.Add(New SQLiteParameter("@VORNAME", vorname))
        params.Add(New SQLiteParameter("@NACHNAME", nachname))
        params.Add(New SQLiteParameter("@SEX", sex))
        params.Add(New SQLiteParameter("@GEB_DATUM", gebDatum))
        params.Add(New SQLiteParameter("@GEB_ORT", gebOrt))
        params.Add(New SQLiteParameter("@GEB_NAME", gebName))
        params.Add(New SQLiteParameter("@STAAT", staat))
        params.Add(New SQLiteParameter("@ADRESSE_STAAT", adresseStaat))
        params.Add(New SQLiteParameter("@PLZ", plz))
        params.Add(New SQLiteParameter("@ORT", ort))
        params.Add(New SQLiteParameter("@STRASSE", strasse))
        params.Add(New SQLiteParameter("@HAUS_NR", hausNr))
        params.Add(New SQLiteParameter("@SPENDE", spende))
        params.Add(New SQLiteParameter("@SPENDENJAHR", spendenJahr))
        params.Add(New SQLiteParameter("@GEMEINDE", gemeinde))
        params.Add(New SQLiteParameter("@COMMENT", comment))

        If uid = Guid.Empty Then
            ' `CRDAT` is set only on insert, so later updates keep the original creation time that
            ' `GetSpenden` sorts by.
            uid = Guid.NewGuid()
            params.Add(New SQLiteParameter("@CRDAT", Now))
            strSQL = "insert into Spenden(UID,TITEL,VORNAME,NACHNAME ,SEX ,GEB_DATUM ,GEB_ORT ,GEB_NAME ,STAAT" & vbCrLf
            strSQL += ",ADRESSE_STAAT ,PLZ ,ORT ,STRASSE ,HAUS_NR ,CRDAT, NR, SPENDE, SPENDENJAHR, GEMEINDE, COMMENT)" & vbCrLf
            strSQL += "values (@UID, @TITEL, @VORNAME, @NACHNAME, @SEX, @GEB_DATUM, @GEB_ORT, @GEB_NAME, @STAAT, " & vbCrLf
            ' `NR` is computed inside the insert as the current maximum plus one. For existing
            ' numbers 1, 2 and 7 the new row gets 8, and an empty table gives 1.
            strSQL += "@ADRESSE_STAAT, @PLZ, @ORT, @STRASSE, @HAUS_NR , @CRDAT, (select ifnull(max(NR),0) + 1 from Spenden), @SPENDE, @SPENDENJAHR, @GEMEINDE, @COMMENT)" & vbCrLf
        Else
            ' The update leaves `NR`, `CRDAT`, `DELETED`, `DURCHGEFUEHRT`, `vbPK` and the error
            ' columns unchanged.
            strSQL = "update Spenden set TITEL=@TITEL,VORNAME=@VORNAME,NACHNAME=@NACHNAME ,SEX=@SEX ,GEB_DATUM=@GEB_DATUM ,GEB_ORT=@GEB_ORT ,GEB_NAME=@GEB_NAME ,STAAT=@STAAT" & vbCrLf
            strSQL += ",ADRESSE_STAAT=@ADRESSE_STAAT ,PLZ=@PLZ ,ORT=@ORT ,STRASSE=@STRASSE ,HAUS_NR=@HAUS_NR ,SPENDE=@SPENDE ,SPENDENJAHR=@SPENDENJAHR, GEMEINDE=@GEMEINDE, COMMENT=@COMMENT" & vbCrLf
            strSQL += "where UID=@UID" & vbCrLf
        End If

        ' Added after the branch so that both statements bind `@UID`, and the insert gets the id
        ' generated above.
        params.Add(New SQLiteParameter("UID", uid))
        Dim rows As Integer = ExecuteNonQuery(ds, strSQL, params)
        If rows > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds one history row with a fresh id and the current time. `spendenUid` is ByRef but is not
    ''' changed here.
    ''' </summary>
    Public Shared Function InsertSpendenLog(ds As SQLiteConnection, ByRef spendenUid As Guid, type As String, success As Boolean,
                                            errorText As String, refNr As String, Optional messageRefID As Guid = Nothing) As Boolean
        Dim strSQL As String = ""

        Dim params As New List(Of SQLiteParameter)

        params.Add(New SQLiteParameter("@UID", Guid.NewGuid()))
        params.Add(New SQLiteParameter("@SPENDEUID", spendenUid))
        params.Add(New SQLiteParameter("@TYPE", type))
        params.Add(New SQLiteParameter("@STATUS", errorText))
        params.Add(New SQLiteParameter("@SUCCESS", success))
        params.Add(New SQLiteParameter("@CRDAT", Now))
        ' `Nothing` for a `Guid` equals `Guid.Empty`, so the default argument, or an empty id, is
        ' stored as NULL rather than as an all-zero `Guid`.
        params.Add(New SQLiteParameter("MessageRefID", If(messageRefID = Nothing, DBNull.Value, CObj(messageRefID))))
        params.Add(New SQLiteParameter("REFNR", refNr))

        strSQL = "insert into Log(UID,SPENDEUID,TYPE,STATUS,SUCCESS,CRDAT,MessageRefID,REFNR)" & vbCrLf
        strSQL += "values (@UID, @SPENDEUID, @TYPE, @STATUS, @SUCCESS, @CRDAT, @MessageRefID, @REFNR)" & vbCrLf

        Dim rows As Integer = ExecuteNonQuery(ds, strSQL, params)
        If rows > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Soft delete: the row stays in the table and only `DELETED` is set to 1, which hides it from
    ''' all three selection queries.
    ''' </summary>
    Public Shared Function DeleteSpende(ds As SQLiteConnection, uid As Guid) As Boolean
        Dim strSQL As String = ""

        Dim params As New List(Of SQLiteParameter)

        params.Add(New SQLiteParameter("UID", uid))

        strSQL = "update Spenden set DELETED=1" & vbCrLf
        strSQL += "where UID=@UID" & vbCrLf

        Dim rows As Integer = ExecuteNonQuery(ds, strSQL, params)
        If rows > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Marks a record completed with `DURCHGEFUEHRT`=1, which removes it from both selection
    ''' queries. It clears `ERROR` and stores the message id, reference number and test flag.
    ''' </summary>
    Public Shared Function SpendeFreigegeben(ds As SQLiteConnection, uid As Guid, messageRefID As Guid, refNr As String, isTest As Boolean) As Boolean
        Dim strSQL As String = ""

        Dim params As New List(Of SQLiteParameter)

        params.Add(New SQLiteParameter("UID", uid))
        params.Add(New SQLiteParameter("durch", 1))
        params.Add(New SQLiteParameter("Error", DBNull.Value))
        params.Add(New SQLiteParameter("MessageRefID", messageRefID))
        params.Add(New SQLiteParameter("REFNR", refNr))
        params.Add(New SQLiteParameter("bmfTest", isTest))

        strSQL = "update Spenden set DURCHGEFUEHRT=@durch," & vbCrLf
        strSQL += "ERROR=@Error," & vbCrLf
        strSQL += "MessageRefID=@MessageRefID," & vbCrLf
        strSQL += "BMFTEST=@bmfTest," & vbCrLf
        strSQL += "REFNR=@REFNR" & vbCrLf
        strSQL += "where UID=@UID" & vbCrLf

        ' The success log row is written before the update and on its own statement, so it exists
        ' even when the update matches no row.
        InsertSpendenLog(ds, uid, DBLayer.TypeBMF, True, "", refNr, messageRefID)

        Dim rows As Integer = ExecuteNonQuery(ds, strSQL, params)
        If rows > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' `DURCHGEFUEHRT` stays 0, so the record remains in `GetSpendenForFreigabe` for another
    ''' attempt. The record's `REFNR` is reset to an empty string, while the failure log row keeps
    ''' the `refNr` that was passed in.
    ''' </summary>
    Public Shared Function SpendeFreigegebenError(ds As SQLiteConnection, uid As Guid, fehler As String, messageRefID As Guid, refNr As String) As Boolean
        Dim strSQL As String = ""

        Dim params As New List(Of SQLiteParameter)

        params.Add(New SQLiteParameter("UID", uid))
        params.Add(New SQLiteParameter("durch", 0))
        params.Add(New SQLiteParameter("Error", fehler))
        params.Add(New SQLiteParameter("MessageRefID", messageRefID))
        params.Add(New SQLiteParameter("REFNR", ""))

        strSQL = "update Spenden set DURCHGEFUEHRT=@durch," & vbCrLf
        strSQL += "ERROR=@Error," & vbCrLf
        strSQL += "MessageRefID=@MessageRefID," & vbCrLf
        strSQL += "REFNR=@REFNR" & vbCrLf
        strSQL += "where UID=@UID" & vbCrLf

        InsertSpendenLog(ds, uid, DBLayer.TypeBMF, False, fehler, refNr, messageRefID)

        Dim rows As Integer = ExecuteNonQuery(ds, strSQL, params)
        If rows > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Stores the looked-up `vbPK`, clears any earlier lookup error and records whether it came
    ''' from a test run. The BMI log row has an empty reference and a NULL message id.
    ''' </summary>
    Public Shared Function SpendeSetvbPK(ds As SQLiteConnection, uid As Guid, vbPK As String, isTest As Boolean) As Boolean
        Dim strSQL As String = ""

        Dim params As New List(Of SQLiteParameter)

        params.Add(New SQLiteParameter("UID", uid))
        params.Add(New SQLiteParameter("vbPK", vbPK))
        params.Add(New SQLiteParameter("vbPKerror", DBNull.Value))
        params.Add(New SQLiteParameter("bmiTest", isTest))

        strSQL = "update Spenden set vbPK=@vbPK," & vbCrLf
        strSQL += "VBPKERROR=@vbPKerror," & vbCrLf
        strSQL += "BMITEST=@bmiTest" & vbCrLf
        strSQL += "where UID=@UID" & vbCrLf

        InsertSpendenLog(ds, uid, DBLayer.TypeBMI, True, "", "")

        Dim rows As Integer = ExecuteNonQuery(ds, strSQL, params)
        If rows > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' `vbPK` is set to NULL together with the error text, so a record with both names present
    ''' shows up again in `GetSpendenForvPK`.
    ''' </summary>
    Public Shared Function SpendeSetvbPKError(ds As SQLiteConnection, uid As Guid, vbPKError As String) As Boolean
        Dim strSQL As String = ""

        Dim params As New List(Of SQLiteParameter)

        params.Add(New SQLiteParameter("UID", uid))
        params.Add(New SQLiteParameter("vbPK", DBNull.Value))
        params.Add(New SQLiteParameter("vbPKerror", vbPKError))

        strSQL = "update Spenden set vbPK=@vbPK," & vbCrLf
        strSQL += "VBPKERROR=@vbPKerror" & vbCrLf
        strSQL += "where UID=@UID" & vbCrLf

        InsertSpendenLog(ds, uid, DBLayer.TypeBMI, False, vbPKError, "")

        Dim rows As Integer = ExecuteNonQuery(ds, strSQL, params)
        If rows > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets the check flag and clears its error text. Unlike the stage methods above, it writes no
    ''' `Log` row.
    ''' </summary>
    Public Shared Function SpendeBMFErfolgreich(ds As SQLiteConnection, uid As Guid) As Boolean
        Dim strSQL As String = ""

        Dim params As New List(Of SQLiteParameter)

        params.Add(New SQLiteParameter("UID", uid))
        params.Add(New SQLiteParameter("BMFC", 1))
        params.Add(New SQLiteParameter("BMFCE", DBNull.Value))

        strSQL = "update Spenden set BMFCHECK=@BMFC," & vbCrLf
        strSQL += "BMFCHECKERROR=@BMFCE" & vbCrLf
        strSQL += "where UID=@UID" & vbCrLf

        Dim rows As Integer = ExecuteNonQuery(ds, strSQL, params)
        If rows > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Counterpart of `SpendeBMFErfolgreich`: the flag goes back to 0 and the error text is kept;
    ''' no `Log` row is written.
    ''' </summary>
    Public Shared Function SpendeBMFFehler(ds As SQLiteConnection, uid As Guid, errorText As String) As Boolean
        Dim strSQL As String = ""

        Dim params As New List(Of SQLiteParameter)

        params.Add(New SQLiteParameter("UID", uid))
        params.Add(New SQLiteParameter("BMFC", 0))
        params.Add(New SQLiteParameter("BMFCE", errorText))

        strSQL = "update Spenden set BMFCHECK=@BMFC," & vbCrLf
        strSQL += "BMFCHECKERROR=@BMFCE" & vbCrLf
        strSQL += "where UID=@UID" & vbCrLf

        Dim rows As Integer = ExecuteNonQuery(ds, strSQL, params)
        If rows > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The statement has no `WHERE`, so it resets `BMFCHECK` and `BMFCHECKERROR` on every row,
    ''' deleted ones included. It returns True whenever the table is not empty.
    ''' </summary>
    Public Shared Function UpdateDebugTest(ds As SQLiteConnection) As Boolean
        Dim strSQL As String = ""

        Dim params As New List(Of SQLiteParameter)

        params.Add(New SQLiteParameter("BMFC", 0))
        params.Add(New SQLiteParameter("BMFCE", DBNull.Value))

        strSQL = "update Spenden set BMFCHECK=@BMFC," & vbCrLf
        strSQL += "BMFCHECKERROR=@BMFCE" & vbCrLf

        Dim rows As Integer = ExecuteNonQuery(ds, strSQL, params)
        If rows > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each `ALTER` runs in its own `Try` with the exception discarded, so a column that already
    ''' exists does not stop the others. That makes the method repeatable on every start against
    ''' both old and new files.
    ''' </summary>
    Public Shared Sub UpadteTable(ds As SQLiteConnection)
        Try
            Dim strAlterSQL = "ALTER TABLE Spenden ADD COLUMN REFNR [nvarchar](2000) NULL"
            ExecuteNonQuery(ds, strAlterSQL)
        Catch ex As Exception

        End Try

        Try
            Dim strAlterSQL = "ALTER TABLE Log ADD COLUMN REFNR [nvarchar](2000) NULL"
            ExecuteNonQuery(ds, strAlterSQL)
        Catch ex As Exception

        End Try

        Try
            Dim strAlterSQL = "ALTER TABLE Spenden ADD COLUMN COMMENT [nvarchar](2000) NULL"
            ExecuteNonQuery(ds, strAlterSQL)
        Catch ex As Exception

        End Try

        Try
            Dim strAlterSQL = "ALTER TABLE Spenden ADD BMFCHECK [bit] NOT NULL DEFAULT 0 NULL"
            ExecuteNonQuery(ds, strAlterSQL)
        Catch ex As Exception

        End Try

        Try
            Dim strAlterSQL = "ALTER TABLE Spenden ADD COLUMN BMFCHECKERROR [nvarchar](2000) NULL"
            ExecuteNonQuery(ds, strAlterSQL)
        Catch ex As Exception

        End Try

        Try
            Dim strAlterSQL = "ALTER TABLE Spenden ADD COLUMN [BMITEST] NOT NULL DEFAULT 0 NULL"
            ExecuteNonQuery(ds, strAlterSQL)
        Catch ex As Exception

        End Try

        Try
            Dim strAlterSQL = "ALTER TABLE Spenden ADD COLUMN [BMFTEST] NOT NULL DEFAULT 0 NULL"
            ExecuteNonQuery(ds, strAlterSQL)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Parameters are attached only when the list has entries. The result is the affected-row count
    ''' from the command. The command is disposed, but the connection is left open for the caller.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ds As SQLiteConnection, sql As String, Optional params As List(Of SQLiteParameter) = Nothing) As Integer
        Dim affectedRows As Integer = -1
        Using cmd As SQLiteCommand = New SQLiteCommand(sql, ds)
            If params IsNot Nothing AndAlso params.Count > 0 Then
                cmd.Parameters.AddRange(params.ToArray())
            End If
            affectedRows = cmd.ExecuteNonQuery()
        End Using
        Return affectedRows
    End Function

    ''' <summary>
    ''' Same parameter handling as `ExecuteNonQuery`; a `SQLiteDataAdapter` fills a new `DataTable`
    ''' from the command, and an empty table is returned when no rows match.
    ''' </summary>
    Public Shared Function RunQuery(ds As SQLiteConnection, sql As String, Optional params As List(Of SQLiteParameter) = Nothing) As DataTable
        Dim result As New DataTable()
        Using cmd As SQLiteCommand = New SQLiteCommand(sql, ds)
            If params IsNot Nothing AndAlso params.Count > 0 Then
                cmd.Parameters.AddRange(params.ToArray())
            End If
            Using da As SQLiteDataAdapter = New SQLiteDataAdapter(cmd)
                da.Fill(result)
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Treats both `DBNull` (a NULL column) and `Nothing` as missing. For example, a NULL `vbPK`
    ''' read with default "" yields "".
    ''' </summary>
    Public Shared Function GetValueOrDefault(value As Object, Optional defaultValue As Object = Nothing) As Object
        If IsDBNull(value) OrElse value Is Nothing Then
            Return defaultValue
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Passing an exception forces the entry type to `Error`. Each entry is written as "time: type:
    ''' functionName: info", followed by a new line, a tab and the exception text when there is one.
    ''' With `show` True the same message and exception appear in a message box before the file is
    ''' written.
    ''' </summary>
    Public Shared Sub Log(ByVal info As String, ByVal functionName As String, Optional ByVal ex As Exception = Nothing,
                   Optional ByVal entryType As LogType = LogType.Info, Optional ByVal show As Boolean = False)
        Try
            Dim sException As String = String.Empty
            Dim showInfo = info
            Dim icon = MsgBoxStyle.Information

            If ex IsNot Nothing Then
                entryType = LogType.Error
                sException = ex.ToString
            End If

            Dim sTotal As String = Now.ToString + ": " + entryType.ToString + ": " + functionName + ": " + info
            If sException <> String.Empty Then
                sTotal += vbNewLine + vbTab + sException
                showInfo &= vbCrLf & vbCrLf & sException
            End If

            If show Then
                If entryType = LogType.Error Then
                    icon = MsgBoxStyle.Exclamation
                End If

                MsgBox(showInfo, icon, "Spenden...")
            End If

            ' Appends to a file relative to the working directory. Any failure while showing or
            ' writing is caught below, so `Log` never throws back to its caller.
            System.IO.File.AppendAllText(DBLayer.LogFile, sTotal & vbNewLine)
        Catch exLog As Exception
            Dim t = exLog

        End Try
    End Sub

End Class
