' Looks up a vbPK for a person from a database row through WebSoap.GetvbPk and returns it in a
' Result. GetvbPK turns the row into a PersonInfoType via the two GetVbBKPerson overloads and
' queries once with the full data. If that fails while an address was given, it clears the address
' and queries again, keeping the first result as SubResult. The area is passed twice, as
' Bereich-BereichsNummer and as a URN built from BereichPraefix. Errors are logged through
' DBLayer.Log and reported in the Result instead of thrown.
Imports SpendenWebService.vbPKWebService

Public Class vbPK
    ''' <summary>
    ''' Prefix of the area URN: with Bereich AB and BereichsNummer 12 the service receives AB-12 and
    ''' urn:publicid:gv.at:wbpk+AB+12.
    ''' </summary>
    Private Const BereichPraefix As String = "urn:publicid:gv.at:wbpk+"

    ''' <summary>
    ''' If the person cannot be built, no query is made and the default Result is returned, with
    ''' IsError False and vbPK Nothing. The retry check below short-circuits on IsError before
    ''' touching the Nothing person. An exception sets IsError and puts the full exception text into
    ''' ErrorText.
    ''' </summary>
    Public Shared Function GetvbPK(row As DataRow) As Result
        Dim res As New Result
        Try
            Dim person = GetVbBKPerson(row)
            If (person IsNot Nothing) Then
                res = WebSoap.GetvbPk(person, My.Settings.Bereich & "-" & My.Settings.BereichsNummer, BereichPraefix & My.Settings.Bereich & "+" & My.Settings.BereichsNummer)
            End If
            ' A retry happens only after a failed lookup, and only when the address holds at least
            ' one non-empty field, since a second query with an already empty address would repeat
            ' the first. VB string comparison treats Nothing as empty, so fields left unset by
            ' GetVbBKPerson count as empty.
            If (res.IsError AndAlso person.RegularDomicile IsNot Nothing AndAlso person.RegularDomicile.DeliveryAddress IsNot Nothing) Then
                If (person.RegularDomicile.PostalCode <> String.Empty OrElse person.RegularDomicile.DeliveryAddress.BuildingNumber <> String.Empty OrElse person.RegularDomicile.DeliveryAddress.StreetName <> String.Empty) Then
                    ' Clearing postal code, building number and street leaves only the name, birth
                    ' date and other personal fields in the second query. The person object is
                    ' changed in place.
                    person.RegularDomicile.PostalCode = String.Empty
                    person.RegularDomicile.DeliveryAddress.BuildingNumber = String.Empty
                    person.RegularDomicile.DeliveryAddress.StreetName = String.Empty
                    Dim res2 = WebSoap.GetvbPk(person, My.Settings.Bereich & "-" & My.Settings.BereichsNummer, BereichPraefix & My.Settings.Bereich & "+" & My.Settings.BereichsNummer)
                    ' The first failed result is kept as SubResult of the second, so callers can
                    ' see both error codes. The second result is returned whether it succeeds or
                    ' fails.
                    res2.SubResult = res
                    res = res2
                End If
            End If
        Catch ex As Exception
            res.IsError = True
            res.ErrorText = ex.ToString()
            DBLayer.Log("Fehler beim Abfragen der vbPK!", "GetvbPK", ex, DBLayer.LogType.Info, True)
        End Try
        Return res
    End Function
    Private Shared Function GetVbBKPerson(row As DataRow) As PersonInfoType
        ' Arguments are positional, so the column order must follow the parameter list. STAAT
        ' fills Nationality, GEB_NAME fills AlternativeName and TITEL fills PrefixedDegree, while
        ' CountryOfBirth and SuffixedDegree are always passed as Nothing.
        Return GetVbBKPerson(DBLayer.GetValueOrDefault(row("VORNAME"), Nothing), DBLayer.GetValueOrDefault(row("NACHNAME"), Nothing), DBLayer.GetValueOrDefault(row("GEB_DATUM"), Nothing), DBLayer.GetValueOrDefault(row("GEB_ORT"), Nothing), Nothing, DBLayer.GetValueOrDefault(row("STAAT"), Nothing), DBLayer.GetValueOrDefault(row("SEX"), Nothing), DBLayer.GetValueOrDefault(row("PLZ"), Nothing), DBLayer.GetValueOrDefault(row("GEB_NAME"), Nothing), DBLayer.GetValueOrDefault(row("TITEL"), Nothing), Nothing, DBLayer.GetValueOrDefault(row("HAUS_NR"), Nothing), DBLayer.GetValueOrDefault(row("STRASSE"), Nothing))
    End Function
    ''' <summary>
    ''' Always creates RegularDomicile and its DeliveryAddress, even without address data, so
    ''' GetvbPK's null checks on them pass for any person built here. On any exception it logs and
    ''' returns Nothing.
    ''' </summary>
    Private Shared Function GetVbBKPerson(givenName As String, familyName As String, DateOfBirth As DateTime,
                                          Optional PlaceOfBirth As String = Nothing, Optional CountryOfBirth As String = Nothing, Optional Nationality As String = Nothing, Optional Sex As String = Nothing, Optional PostalCode As String = Nothing, Optional AlternativeName As String = Nothing, Optional PrefixedDegree As String = Nothing, Optional SuffixedDegree As String = Nothing,
                                          Optional Hausnummer As String = Nothing, Optional Strasse As String = Nothing) As PersonInfoType
        Dim person As PersonInfoType = Nothing
        Try
            person = New PersonInfoType()
            person.RegularDomicile = New PostalAddressType()
            person.RegularDomicile.DeliveryAddress = New DeliveryAddressType()
            person.Person = New PhysicalPersonType()
            person.Person.Name = New PersonNameType()

            person.Person.Name.FamilyName = familyName
            person.Person.Name.GivenName = givenName
            ' The birth date is sent as yyyy-MM-dd text, e.g. 7 March 1980 becomes 1980-03-07, and
            ' the time of day is dropped.
            person.Person.DateOfBirth = DateOfBirth.ToString("yyyy-MM-dd")

            ' Each optional field is set only when non-empty. Nothing compares equal to an empty
            ' string here, so omitted arguments leave the property unset.
            If (CountryOfBirth <> String.Empty) Then person.Person.CountryOfBirth = CountryOfBirth
            If (PrefixedDegree <> String.Empty) Then person.Person.Name.PrefixedDegree = PrefixedDegree
            If (SuffixedDegree <> String.Empty) Then person.Person.Name.SuffixedDegree = SuffixedDegree
            If (Nationality <> String.Empty) Then person.Person.Nationality = Nationality
            If (PlaceOfBirth <> String.Empty) Then person.Person.PlaceOfBirth = PlaceOfBirth
            If (Sex <> String.Empty) Then person.Person.Sex = Sex
            ' The birth name goes into a separate AlternativeNameType as its family name, and that
            ' object is created only when a value exists.
            If (AlternativeName <> String.Empty) Then
                person.Person.AlternativeName = New AlternativeNameType()
                person.Person.AlternativeName.FamilyName = AlternativeName
            End If

            If (PostalCode <> String.Empty) Then person.RegularDomicile.PostalCode = PostalCode
            If (Hausnummer <> String.Empty) Then person.RegularDomicile.DeliveryAddress.BuildingNumber = Hausnummer
            If (Strasse <> String.Empty) Then person.RegularDomicile.DeliveryAddress.StreetName = Strasse

        Catch ex As Exception
            DBLayer.Log("Fehler beim Person Erstellen!", "GetVbBKPerson", ex, DBLayer.LogType.Info, True)
            person = Nothing
        End Try
        Return person
    End Function
    ''' <summary>
    ''' Lookup outcome. Unlike the submission Result, IsError is a settable flag defaulting to
    ''' False, and SubResult links to the earlier failed attempt when GetvbPK retried without the
    ''' address.
    ''' </summary>
    Public Class Result
        Public Property vbPK As String
        Public Property ErrorCode As String
        Public Property ErrorText As String
        Public Property IsError As Boolean
        Public Property SubResult As Result

        Public Sub New()
            IsError = False
        End Sub
        Public Sub New(vbPK As String)
            Me.New()
            Me.vbPK = vbPK
        End Sub
        Public Sub New(isError As Boolean)
            Me.New()
            Me.IsError = isError
        End Sub

        ''' <summary>
        ''' Maps the service's F-prefixed fault codes to German messages. F231 and F233 share one
        ''' text, and F501, F502 and F504 share another. Any unlisted code, including Nothing, gets
        ''' the generic unknown-error text.
        ''' </summary>
        Public Shared Function GetErrorText(errorCode As String) As String
            Dim ErrorText As String = ""
            Select Case errorCode
                Case "F230"
                    ErrorText = "Es konnte keine Person im ZMR und/oder ERnP gefunden werden."
                Case "F231"
                    ErrorText = "Es wurden zu viele Personen im ZMR und/oder ERnP gefunden, so dass das Ergebnis nicht eindeutig war. Mit weiteren Suchkriterien kann das Ergebnis noch eindeutig gemacht werden."
                Case "F233"
                    ErrorText = "Es wurden zu viele Personen im ZMR und/oder ERnP gefunden, so dass das Ergebnis nicht eindeutig war. Mit weiteren Suchkriterien kann das Ergebnis noch eindeutig gemacht werden."
                Case "F401"
                    ErrorText = "Es fehlt die Rollenberechtigung. Entweder wird im PVP nicht die erforderliche Rolle mit gesendet, oder sie wird vom Anwendungsportal gefiltert."
                Case "F402"
                    ErrorText = "Session-ID wurde nicht mit gesendet. Für diese Funktion muss die Session-ID, die in einem vorausgegangen Request geantwortet wurde mit gesendet werden."
                Case "F403"
                    ErrorText = "Mit gesendete Session-ID konnte nicht zugeordnet werden. Es sollte die Session-ID geprüft werden. Ist diese zu alt, muss erneut abgefragt werden."
                Case "F404"
                    ErrorText = "Die Organisation mit dem angegebenen Verwaltungskennzeichen (VKZ) ist nicht für den angegebenen Bereich zur Errechnung von bPK berechtigt."
                Case "F405"
                    ErrorText = "Das Verwaltungskennzeichen (VKZ) oder der Bereich für die bPK fehlt. Beides sind Pflichtfelder."
                Case "F407"
                    ErrorText = "Es wird ein Behördenkennzeichen benötigt."
                Case "F408"
                    ErrorText = "Ein technische Fehler ist beim Speichern der Session-ID aufgetreten."
                Case "F410"
                    ErrorText = "Ihr VKZ und Ihre ParticipantID dürfen für diesen Bereich keine BPKs berechnen"
                Case "F411"
                    ErrorText = "Die Bereiche AS, ZP-TD und GH-GD dürfen nicht unverschlüsselt berechnet werden"
                Case "F430"
                    ErrorText = "Für eine Personenabfrage müssen neben Familienname und Vorname zumindest ein weiteres Kriterium angegeben werden."
                Case "F431"
                    ErrorText = "Das eingemeldete Geburtsdatum ist ungültig. Siehe Kapitel 3.1.1."
                Case "F432"
                    ErrorText = "Die Bereichsangabe ist ungültig. Sie muss immer mit vollständigem Präfix erfolgen. zum Beispiel urn:publicid:gv.at:cdid+SA um eine bPK für den Bereich SA zu erhalten."
                Case "F435"
                    ErrorText = "Ungültige Angabe von einem Geschlecht. Gültige Werte sind male und female."
                Case "F436"
                    ErrorText = "Die Bereichsangabe ist ungültig. Siehe Kapitel 0"
                Case "F438"
                    ErrorText = "Diese Meldung kommt bei ungültigen Zeichen im Request. Grundsätzlich unterstützt das SZR, ZMR und ERnP den Zeichensatz UTF-8. Allerdings sind nicht alle Zeichen daraus erlaubt. Wird eines dieser Zeichen zum Beispiel im Familienname mitgesendet, kommt diese Meldung"
                Case "F439"
                    ErrorText = "Es kann nicht mit der bPK für einen Bereich gesucht werden, um die bPK einer Person zu einem anderen Bereich zu erhalten. Fragen Sie dazu verschlüsselte bPK ab."
                Case "F441"
                    ErrorText = "Das XML-Element Identification muss mit Value und Type gesendet werden, da es sonst als ungültig angesehen wird."
                Case "F450"
                    ErrorText = "Das gesuchte Geburtsdatum liegt in der Zukunft"
                Case "F490"
                    ErrorText = "Dies ist ein Portalfehler: Zertifikatsüberprüfung fehlgeschlagen (z.B. ungültige Root-CA, Zertifikat am Portal abgelaufen oder nicht registriert"
                Case "F501", "F502", "F504"
                    ErrorText = "Technische Fehler. Nach einiger Zeit erneut versuchen. Sollte die Meldung weiter bestehen, SZR-Support kontaktieren."
                Case Else
                    ErrorText = "Es ist ein unbekannter Fehler aufgetreten!"
            End Select
            Return ErrorText
        End Function
    End Class
End Class
