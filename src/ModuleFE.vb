' Sends documents to a JSON-over-HTTP web service and fetches documents from it, reporting each
' outcome through result files that sit beside a command file. Every service call ends in
' GenericREST_Function. It builds the URL from a configured base address plus the operation name,
' adds a Base64 "user|password" Authorization header from GetAuthString, posts the body and
' returns the deserialized JSON reply. Success or failure also travels through the shared
' RISPOSTA_FUNZ_REST string. That string is reset to "OK:" when each call starts and becomes
' "NOK:" plus the message when an exception is caught, so a caller must read it straight after its
' own call and before any other call. InviaFileFattura and RiceviFatturePassive turn that status
' into a .OK or .NOK file derived from the .CMD path they receive. The parameterless subs each run
' one operation with fixed sample input, and most then show a message box or stop in the debugger
' so the reply can be inspected.
Imports System.Net
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Text

Module ModuleFE
    Dim isAdmin As Boolean

    ''' <summary>
    ''' Reads one XML file, sends it through InviaDocumentoSingolo, and writes the reply next to the
    ''' command file. On success the .OK file gets three lines: Descrizione, Esito and Nome. A
    ''' service error gives a .NOK file of the same height, and any exception gives a one-line .NOK
    ''' file. The two path parts are joined with "/", so sSoloPath "c:/in" and name "a.xml" read
    ''' "c:/in/a.xml". If that file does not exist, ReadAllBytes throws and the Catch records the
    ''' message.
    ''' </summary>
    Public Function InviaFileFattura(ByVal sSoloNomeFileXML As String, ByVal sSoloPath As String, ByVal sPathFileComandi As String) As Boolean
        Try
            Dim STR_B64 = Convert.ToBase64String(File.ReadAllBytes(sSoloPath & "/" & sSoloNomeFileXML))
            Dim RisultatoFunz As String
            Dim Risposta As Object

            ' Base64 text uses only letters, digits, "+", "/" and "=". It can therefore go inside
            ' the JSON string literal without escaping, which is why the body is built by
            ' interpolation and not by a serializer. FileName is sent empty, so the only document
            ' data in the body is the Base64 content.
            Dim requestData = $"{{""FileName"":"""",""Base64Content"":""{STR_B64}""}}"

            ' GenericREST_Function resets RISPOSTA_FUNZ_REST and may overwrite it, so the status
            ' test must come right after this call and before any other service call.
            Risposta = GenericREST_Function("InviaDocumentoSingolo", requestData)
            Dim ObjWrite As StreamWriter
            ' GenericREST_Function leaves the status either exactly "OK:" or "NOK:" followed by a
            ' message. With these two tests, every outcome of the call writes one result file.
            If RISPOSTA_FUNZ_REST = "OK:" Then
                ' Indexing by key relies on late binding over the Dictionary(Of String, Object)
                ' that DeserializeObject returns for a JSON object. An empty response yields a
                ' status code instead, and this line then throws into the Catch below before
                ' any .OK file is opened.
                RisultatoFunz = Convert.ToString(Risposta("Descrizione"))
                ' Example result path: "c:/cmd/job1.cmd" becomes "c:/cmd/job1.OK". Only the
                ' extension is matched without regard to case, so the folder stays as given.
                ' Append is False, so an earlier result file is overwritten.
                ObjWrite = My.Computer.FileSystem.OpenTextFileWriter(Replace(sPathFileComandi, ".CMD", ".OK", Compare:=CompareMethod.Text), False)
                ObjWrite.WriteLine(RisultatoFunz)
                ' A key missing from the reply throws KeyNotFoundException into the Catch. The .OK
                ' file has already been created by then, so a .NOK file with the exception text is
                ' written beside it. Convert.ToString turns a null JSON value into an empty line.
                ObjWrite.WriteLine(Convert.ToString(Risposta("Esito")))
                ObjWrite.WriteLine(Convert.ToString(Risposta("Nome")))
                ObjWrite.Close()
            ElseIf Left(RISPOSTA_FUNZ_REST, 4) = "NOK:" Then
                ObjWrite = My.Computer.FileSystem.OpenTextFileWriter(Replace(sPathFileComandi, ".CMD", ".NOK", Compare:=CompareMethod.Text), False)
                ObjWrite.WriteLine(Mid(RISPOSTA_FUNZ_REST, 5))
                ObjWrite.WriteLine("")
                ObjWrite.WriteLine("")
                ObjWrite.Close()
            End If
            ' True only means that no exception reached this method. A service failure that ended
            ' in the .NOK branch above also returns True, so the result files are the real
            ' outcome.
            InviaFileFattura = True
        Catch ex As Exception
            ' Exceptions from the file read, from indexing the reply or from writing the .OK file
            ' all land here. The .NOK file written here has just the message and no padding lines.
            VisualizzaErrori("Invia file fatt", ex.Message)
            Dim ObjWrite As StreamWriter
            ObjWrite = My.Computer.FileSystem.OpenTextFileWriter(Replace(sPathFileComandi, ".CMD", ".NOK", Compare:=CompareMethod.Text), False)
            ObjWrite.WriteLine(ex.Message)
            ObjWrite.Close()
            InviaFileFattura = False
        End Try
    End Function

    ''' <summary>
    ''' Downloads one file through MassiveDownload_GetFile and writes the reply as four lines to the
    ''' .OK file derived from the command path: FileName, Content, Base64Content, OptInfo. Errors
    ''' follow the same .NOK handling as InviaFileFattura. The Boolean result is returned boxed in
    ''' an Object.
    ''' </summary>
    Public Function RiceviFatturePassive(ByVal sPathFileComandi As String) As Object
        Try
            Dim Risposta As Object
            ' The command's LocalFileName carries the id of the file to download.
            Risposta = GenericREST_Function("MassiveDownload_GetFile", FileScambio.LocalFileName)

            Dim ObjWrite As StreamWriter
            If RISPOSTA_FUNZ_REST = "OK:" Then
                Dim NomeFile As String = Convert.ToString(Risposta("FileName"))
                ObjWrite = My.Computer.FileSystem.OpenTextFileWriter(Replace(sPathFileComandi, ".CMD", ".OK", Compare:=CompareMethod.Text), False)
                ObjWrite.WriteLine(NomeFile)
                ' Base64Content is copied to the .OK file as text and is not decoded here.
                ' Whatever reads the .OK file must decode it itself.
                ObjWrite.WriteLine(Convert.ToString(Risposta("Content")))
                ObjWrite.WriteLine(Convert.ToString(Risposta("Base64Content")))
                ObjWrite.WriteLine(Convert.ToString(Risposta("OptInfo")))
                ObjWrite.Close()

            ElseIf Left(RISPOSTA_FUNZ_REST, 4) = "NOK:" Then
                ' The .NOK layout is the message plus two empty lines. This matches
                ' InviaFileFattura, even though the .OK file in this method has four lines.
                ObjWrite = My.Computer.FileSystem.OpenTextFileWriter(Replace(sPathFileComandi, ".CMD", ".NOK", Compare:=CompareMethod.Text), False)
                ObjWrite.WriteLine(Mid(RISPOSTA_FUNZ_REST, 5))
                ObjWrite.WriteLine("")
                ObjWrite.WriteLine("")
                ObjWrite.Close()
            End If
            RiceviFatturePassive = True
        Catch ex As Exception
            ' A reply with no body arrives as a status code, not a dictionary, so indexing it at
            ' FileName throws and ends up here along with any file-writing error.
            VisualizzaErrori("receice passive invoice", ex.Message)
            Dim ObjWrite As StreamWriter
            ObjWrite = My.Computer.FileSystem.OpenTextFileWriter(Replace(sPathFileComandi, ".CMD", ".NOK", Compare:=CompareMethod.Text), False)
            ObjWrite.WriteLine(ex.Message)
            ObjWrite.Close()
            RiceviFatturePassive = False
        End Try
    End Function

    ''' <summary>
    ''' Builds the Authorization header value by Base64-encoding "user|password" in UTF-8. For
    ''' example, user "a" and password "b" give "a|b", which encodes to "YXxi". The value is sent
    ''' without any scheme prefix.
    ''' </summary>
    Private Function GetAuthString() As String
        Dim UserName = USER_MAIL
        Dim Password = PASSWORD_MAIL
        Try
            Dim UserName_Password As String = $"{UserName}|{Password}"
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(UserName_Password))
        Catch ex As Exception
            VisualizzaErrori("Accesso non autorizzato", ex.Message)
            Dim OBJ_FILE As StreamWriter
            OBJ_FILE = My.Computer.FileSystem.OpenTextFileWriter("c:/bratator/netserver/ftp_server/Problemi.NOK", False)
            OBJ_FILE.WriteLine(ex.Message)
            OBJ_FILE.Close()
            ' On failure the message is written to a fixed problem file, and the Integer 0 is
            ' returned through the String return type as the text "0". That text is then sent as
            ' the header value.
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Calls the Test operation with no payload and shows the reply in a message box. The message
    ''' boxes before and after the call show whether the call was reached and whether it returned.
    ''' </summary>
    Public Sub Comuni_01_Test()
        MsgBox("Test")
        ' Nothing is passed as the payload, so GenericREST_Function takes its empty-body branch.
        Dim res = GenericREST_Function("Test", Nothing)
        MsgBox(res)
    End Sub
    Public Sub Comuni_02_GetIdUtente()
        Dim res = GenericREST_Function("GetIdUtente", Nothing)
        ' Debugger.Break stops here when a debugger is attached, so res can be examined. The same
        ' pattern ends most of the sample subs below.
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Comuni_03_GetDenominazioneUtente()
        MsgBox("Dentro get")
        Dim res = GenericREST_Function("GetDenominazioneUtente", Nothing)
        MsgBox(res)
    End Sub
    Public Sub Comuni_04_CheckScadenzaPassword()
        Dim res = GenericREST_Function("CheckScadenzaPassword", Nothing)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Comuni_05_ServiziAttivi()
        Dim res = GenericREST_Function("ServiziAttivi", Nothing)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Comuni_06_ChangePassword()
        ' The JSON is written by hand, so the field names and casing must match what the service
        ' expects exactly.
        Dim requestData As String = "{""IdUser"":-1,""OldPassword"":""12345678"",""NewPassword"":""87654321""}"
        Dim res = GenericREST_Function("ChangePassword", requestData)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Comuni_07_GetPasswordStrength()
        ' GenericREST_Function2 serializes the plain string, so the body is the quoted JSON string
        ' literal and not the bare text.
        Dim res = GenericREST_Function2("GetPasswordStrength", "asdhjjkhwdw")
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Admin_a01_Partner_CreateUserFast()
        ' A sample payload for creating a user, sent exactly as written. RegimeFiscale and
        ' TipoCedente are sent as numbers, not strings.
        Const requestData As String = "{""EmailNotifiche"":""notifiche@mydomain.it"",""Password"":""qwerty123"",""CodiceDestinatario"":""8K355RR"",""codiceFiscale"":""01000000008"",""Denominazione"":""OneSoft 2 Ltd"",""PaesePartitaIva"":""IT"",""PartitaIva"":""01000000008"",""PersonaFisica"":false,""RegimeFiscale"":2,""TipoCedente"":3}"
        Dim res = GenericREST_Function("Partner_CreateUserFast", requestData)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Admin_a02_Partner_GetUtenti()
        Dim res = GenericREST_Function("Partner_GetUtenti", Nothing)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Admin_a03_Partner_GetPartnerUserInfo()
        ' The Integer argument is converted to its decimal text, so the body is the bare number
        ' 12528 with no JSON wrapper.
        Dim res = GenericREST_Function("Partner_GetUserInfo", 12528)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Admin_a04_Partner_ResetPassword()
        Const requestData As String = "{""IdUser"":13171,""NewPassword"":""zxcvbnm987""}"
        Dim res = GenericREST_Function("Partner_ResetPassword", requestData)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Admin_a05_Partner_SetUserState()
        Const requestData As String = "{""IdUtente"":13171,""StatoAttivo"":true}"
        Dim res = GenericREST_Function("Partner_SetUserState", requestData)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Admin_b01_Partner_StatAdmin_CountUsedDocuments()
        Dim res = GenericREST_Function("StatAdmin_CountUsedDocuments", Nothing)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Admin_b02_Partner_StatAdmin_CountUsedDocumentsByDate()
        Const requestData As String = "{""DataFinale_Iso8601"":""2021-12-31T23:59:59Z"",""DataIniziale_Iso8601"":""2021-12-01T00:00:00Z"",""IntervalloDate"":true}"
        Dim res = GenericREST_Function("StatAdmin_CountUsedDocumentsByDate", requestData)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_a01_ConfigUtente()
        Dim res = GenericREST_Function("Config_Utente", Nothing)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_a02_SetConfigUtente()
        Const requestData As String = "{""codiceDestinatario"":""8K355RR"",""codiceFiscale"":""01000000008"",""cognome"":null,""Denominazione"":""OneBye SpA"",""Nome"":null,""PaesePartitaIva"":""IT"",""PartitaIva"":""01000000008"",""PersonaFisica"":false,""RegimeFiscale"":1,""TipoCedente"":3,""Titolo"":null}"
        Dim res = GenericREST_Function("SetConfig_Utente", requestData)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_B01_InviaFatture()
        Const str_b64 As String = "PD94bWwgdmVyc2lvbj0iMS4wIiBlbmNvZGluZz0iVVRGLTgiIHN0YW5kYWxvbmU9InllcyI/Pgo8bnMzOkZhdHR1cmFFbGV0dHJvbmljYSB4bWxuczpuczI9Imh0dHA6Ly93d3cudzMub3JnLzIwMDAvMDkveG1sZHNpZyMiIHhtbG5zOm5zMz0iaHR0cDovL2l2YXNlcnZpemkuYWdlbnppYWVudHJhdGUuZ292Lml0L2RvY3MveHNkL2ZhdHR1cmUvdjEuMiIgdmVyc2lvbmU9IkZQUjEyIj4KICAgIDxGYXR0dXJhRWxldHRyb25pY2FIZWFkZXI+CiAgICAgICAgPERhdGlUcmFzbWlzc2lvbmU+CiAgICAgICAgICAgIDxJZFRyYXNtaXR0ZW50ZT4KICAgICAgICAgICAgICAgIDxJZFBhZXNlPklUPC9JZFBhZXNlPgogICAgICAgICAgICAgICAgPElkQ29kaWNlPjE1NjkxNzMxMDAyPC9JZENvZGljZT4KICAgICAgICAgICAgPC9JZFRyYXNtaXR0ZW50ZT4KICAgICAgICAgICAgPFByb2dyZXNzaXZvSW52aW8+MDA2OTwvUHJvZ3Jlc3Npdm9JbnZpbz4KICAgICAgICAgICAgPEZvcm1hdG9UcmFzbWlzc2lvbmU+RlBSMTI8L0Zvcm1hdG9UcmFzbWlzc2lvbmU+CiAgICAgICAgICAgIDxDb2RpY2VEZXN0aW5hdGFyaW8+VDlLNFpITzwvQ29kaWNlRGVzdGluYXRhcmlvPgogICAgICAgIDwvRGF0aVRyYXNtaXNzaW9uZT4KICAgICAgICA8Q2VkZW50ZVByZXN0YXRvcmU+CiAgICAgICAgICAgIDxEYXRpQW5hZ3JhZmljaT4KICAgICAgICAgICAgICAgIDxJZEZpc2NhbGVJVkE+CiAgICAgICAgICAgICAgICAgICAgPElkUGFlc2U+SVQ8L0lkUGFlc2U+CiAgICAgICAgICAgICAgICAgICAgPElkQ29kaWNlPjE1NjkxNzMxMDAyPC9JZENvZGljZT4KICAgICAgICAgICAgICAgIDwvSWRGaXNjYWxlSVZBPgogICAgICAgICAgICAgICAgPENvZGljZUZpc2NhbGU+MTU2OTE3MzEwMDI8L0NvZGljZUZpc2NhbGU+CiAgICAgICAgICAgICAgICA8QW5hZ3JhZmljYT4KICAgICAgICAgICAgICAgICAgICA8RGVub21pbmF6aW9uZT5aVUNDSEVUIFNSTDwvRGVub21pbmF6aW9uZT4KICAgICAgICAgICAgICAgIDwvQW5hZ3JhZmljYT4KICAgICAgICAgICAgICAgIDxSZWdpbWVGaXNjYWxlPlJGMDE8L1JlZ2ltZUZpc2NhbGU+CiAgICAgICAgICAgIDwvRGF0aUFuYWdyYWZpY2k+CiAgICAgICAgICAgIDxTZWRlPgogICAgICAgICAgICAgICAgPEluZGlyaXp6bz5WSUFMRSBERUxMRSBOQVpJT05JIFVOSVRFIDM8L0luZGlyaXp6bz4KICAgICAgICAgICAgICAgIDxDQVA+MDAwNDY8L0NBUD4KICAgICAgICAgICAgICAgIDxDb211bmU+R3JvdHRhZmVycmF0YTwvQ29tdW5lPgogICAgICAgICAgICAgICAgPFByb3ZpbmNpYT5STTwvUHJvdmluY2lhPgogICAgICAgICAgICAgICAgPE5hemlvbmU+SVQ8L05hemlvbmU+CiAgICAgICAgICAgIDwvU2VkZT4KICAgICAgICA8L0NlZGVudGVQcmVzdGF0b3JlPgogICAgICAgIDxDZXNzaW9uYXJpb0NvbW1pdHRlbnRlPgogICAgICAgICAgICA8RGF0aUFuYWdyYWZpY2k+CiAgICAgICAgICAgICAgICA8SWRGaXNjYWxlSVZBPgogICAgICAgICAgICAgICAgICAgIDxJZFBhZXNlPklUPC9JZFBhZXNlPgogICAgICAgICAgICAgICAgICAgIDxJZENvZGljZT4xMTA2MDUwMTAwMTwvSWRDb2RpY2U+CiAgICAgICAgICAgICAgICA8L0lkRmlzY2FsZUlWQT4KICAgICAgICAgICAgICAgIDxDb2RpY2VGaXNjYWxlPjExMDYwNTAxMDAxPC9Db2RpY2VGaXNjYWxlPgogICAgICAgICAgICAgICAgPEFuYWdyYWZpY2E+CiAgICAgICAgICAgICAgICAgICAgPERlbm9taW5hemlvbmU+TUVESUNBIFNBTiBDQVJMTyBTUkw8L0Rlbm9taW5hemlvbmU+CiAgICAgICAgICAgICAgICA8L0FuYWdyYWZpY2E+CiAgICAgICAgICAgIDwvRGF0aUFuYWdyYWZpY2k+CiAgICAgICAgICAgIDxTZWRlPgogICAgICAgICAgICAgICAgPEluZGlyaXp6bz5WaWEgTWFmZmVvIFBhbnRhbGVvbmkgMTAgPC9JbmRpcml6em8+CiAgICAgICAgICAgICAgICA8Q0FQPjAwMDQ0PC9DQVA+CiAgICAgICAgICAgICAgICA8Q29tdW5lPkZyYXNjYXRpPC9Db211bmU+CiAgICAgICAgICAgICAgICA8UHJvdmluY2lhPlJNPC9Qcm92aW5jaWE+CiAgICAgICAgICAgICAgICA8TmF6aW9uZT5JVDwvTmF6aW9uZT4KICAgICAgICAgICAgPC9TZWRlPgogICAgICAgIDwvQ2Vzc2lvbmFyaW9Db21taXR0ZW50ZT4KICAgIDwvRmF0dHVyYUVsZXR0cm9uaWNhSGVhZGVyPgogICAgPEZhdHR1cmFFbGV0dHJvbmljYUJvZHk+CiAgICAgICAgPERhdGlHZW5lcmFsaT4KICAgICAgICAgICAgPERhdGlHZW5lcmFsaURvY3VtZW50bz4KICAgICAgICAgICAgICAgIDxUaXBvRG9jdW1lbnRvPlREMDE8L1RpcG9Eb2N1bWVudG8+CiAgICAgICAgICAgICAgICA8RGl2aXNhPkVVUjwvRGl2aXNhPgogICAgICAgICAgICAgICAgPERhdGE+MjAyMS0wMi0yMjwvRGF0YT4KICAgICAgICAgICAgICAgIDxOdW1lcm8+MDA2OTwvTnVtZXJvPgogICAgICAgICAgICAgICAgPEltcG9ydG9Ub3RhbGVEb2N1bWVudG8+MjEzLjUwPC9JbXBvcnRvVG90YWxlRG9jdW1lbnRvPgogICAgICAgICAgICA8L0RhdGlHZW5lcmFsaURvY3VtZW50bz4KICAgICAgICAgICAgPERhdGlDb250cmF0dG8+CiAgICAgICAgICAgICAgICA8SWREb2N1bWVudG8+NDc5LTIwMjE8L0lkRG9jdW1lbnRvPgogICAgICAgICAgICAgICAgPERhdGE+MjAyMS0wMi0xODwvRGF0YT4KICAgICAgICAgICAgPC9EYXRpQ29udHJhdHRvPgogICAgICAgIDwvRGF0aUdlbmVyYWxpPgogICAgICAgIDxEYXRpQmVuaVNlcnZpemk+CiAgICAgICAgICAgIDxEZXR0YWdsaW9MaW5lZT4KICAgICAgICAgICAgICAgIDxOdW1lcm9MaW5lYT4xPC9OdW1lcm9MaW5lYT4KICAgICAgICAgICAgICAgIDxEZXNjcml6aW9uZT5ESVNJTkZFWklPTkUgRSBERU9ET1JBWklPTkUgLSBpbnRlcnZlbnRvIGRlbCAxNyBmZWIgMjAyMQpDb250by9pIHBlciBpbCBib25pZmljbzoKSVQzNkwwODk1MTIxOTAwMDAwMDAwMzYxMTk0PC9EZXNjcml6aW9uZT4KICAgICAgICAgICAgICAgIDxRdWFudGl0YT4xLjAwPC9RdWFudGl0YT4KICAgICAgICAgICAgICAgIDxQcmV6em9Vbml0YXJpbz4xNzUuMDA8L1ByZXp6b1VuaXRhcmlvPgogICAgICAgICAgICAgICAgPFByZXp6b1RvdGFsZT4xNzUuMDA8L1ByZXp6b1RvdGFsZT4KICAgICAgICAgICAgICAgIDxBbGlxdW90YUlWQT4yMi4wMDwvQWxpcXVvdGFJVkE+CiAgICAgICAgICAgIDwvRGV0dGFnbGlvTGluZWU+CiAgICAgICAgICAgIDxEYXRpUmllcGlsb2dvPgogICAgICAgICAgICAgICAgPEFsaXF1b3RhSVZBPjIyLjAwPC9BbGlxdW90YUlWQT4KICAgICAgICAgICAgICAgIDxJbXBvbmliaWxlSW1wb3J0bz4xNzUuMDA8L0ltcG9uaWJpbGVJbXBvcnRvPgogICAgICAgICAgICAgICAgPEltcG9zdGE+MzguNTA8L0ltcG9zdGE+CiAgICAgICAgICAgIDwvRGF0aVJpZXBpbG9nbz4KICAgICAgICA8L0RhdGlCZW5pU2Vydml6aT4KICAgICAgICA8RGF0aVBhZ2FtZW50bz4KICAgICAgICAgICAgPENvbmRpemlvbmlQYWdhbWVudG8+VFAwMjwvQ29uZGl6aW9uaVBhZ2FtZW50bz4KICAgICAgICAgICAgPERldHRhZ2xpb1BhZ2FtZW50bz4KICAgICAgICAgICAgICAgIDxNb2RhbGl0YVBhZ2FtZW50bz5NUDA1PC9Nb2RhbGl0YVBhZ2FtZW50bz4KICAgICAgICAgICAgICAgIDxEYXRhUmlmZXJpbWVudG9UZXJtaW5pUGFnYW1lbnRvPjIwMjEtMDItMjI8L0RhdGFSaWZlcmltZW50b1Rlcm1pbmlQYWdhbWVudG8+CiAgICAgICAgICAgICAgICA8R2lvcm5pVGVybWluaVBhZ2FtZW50bz4wPC9HaW9ybmlUZXJtaW5pUGFnYW1lbnRvPgogICAgICAgICAgICAgICAgPERhdGFTY2FkZW56YVBhZ2FtZW50bz4yMDIxLTAyLTIyPC9EYXRhU2NhZGVuemFQYWdhbWVudG8+CiAgICAgICAgICAgICAgICA8SW1wb3J0b1BhZ2FtZW50bz4yMTMuNTA8L0ltcG9ydG9QYWdhbWVudG8+CiAgICAgICAgICAgICAgICA8SUJBTj5JVDM2TDA4OTUxMjE5MDAwMDAwMDAzNjExOTQ8L0lCQU4+CiAgICAgICAgICAgIDwvRGV0dGFnbGlvUGFnYW1lbnRvPgogICAgICAgIDwvRGF0aVBhZ2FtZW50bz4KICAgIDwvRmF0dHVyYUVsZXR0cm9uaWNhQm9keT4KPC9uczM6RmF0dHVyYUVsZXR0cm9uaWNhPgo="

        ' Wraps the single object in a JSON array, because InviaDocumenti takes a list of
        ' documents. Utente_B02_InviaFatturaSingola sends the same object without brackets to
        ' InviaDocumentoSingolo.
        Dim requestData = $"[{{""FileName"":"""",""Base64Content"":""{str_b64}""}}]"
        Dim res = GenericREST_Function("InviaDocumenti", requestData)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_B02_InviaFatturaSingola()
        Const str_b64 As String = "PD94bWwgdmVyc2lvbj0iMS4wIiBlbmNvZGluZz0iVVRGLTgiIHN0YW5kYWxvbmU9InllcyI/Pgo8bnMzOkZhdHR1cmFFbGV0dHJvbmljYSB4bWxuczpuczI9Imh0dHA6Ly93d3cudzMub3JnLzIwMDAvMDkveG1sZHNpZyMiIHhtbG5zOm5zMz0iaHR0cDovL2l2YXNlcnZpemkuYWdlbnppYWVudHJhdGUuZ292Lml0L2RvY3MveHNkL2ZhdHR1cmUvdjEuMiIgdmVyc2lvbmU9IkZQUjEyIj4KICAgIDxGYXR0dXJhRWxldHRyb25pY2FIZWFkZXI+CiAgICAgICAgPERhdGlUcmFzbWlzc2lvbmU+CiAgICAgICAgICAgIDxJZFRyYXNtaXR0ZW50ZT4KICAgICAgICAgICAgICAgIDxJZFBhZXNlPklUPC9JZFBhZXNlPgogICAgICAgICAgICAgICAgPElkQ29kaWNlPjE1NjkxNzMxMDAyPC9JZENvZGljZT4KICAgICAgICAgICAgPC9JZFRyYXNtaXR0ZW50ZT4KICAgICAgICAgICAgPFByb2dyZXNzaXZvSW52aW8+MDA2OTwvUHJvZ3Jlc3Npdm9JbnZpbz4KICAgICAgICAgICAgPEZvcm1hdG9UcmFzbWlzc2lvbmU+RlBSMTI8L0Zvcm1hdG9UcmFzbWlzc2lvbmU+CiAgICAgICAgICAgIDxDb2RpY2VEZXN0aW5hdGFyaW8+VDlLNFpITzwvQ29kaWNlRGVzdGluYXRhcmlvPgogICAgICAgIDwvRGF0aVRyYXNtaXNzaW9uZT4KICAgICAgICA8Q2VkZW50ZVByZXN0YXRvcmU+CiAgICAgICAgICAgIDxEYXRpQW5hZ3JhZmljaT4KICAgICAgICAgICAgICAgIDxJZEZpc2NhbGVJVkE+CiAgICAgICAgICAgICAgICAgICAgPElkUGFlc2U+SVQ8L0lkUGFlc2U+CiAgICAgICAgICAgICAgICAgICAgPElkQ29kaWNlPjE1NjkxNzMxMDAyPC9JZENvZGljZT4KICAgICAgICAgICAgICAgIDwvSWRGaXNjYWxlSVZBPgogICAgICAgICAgICAgICAgPENvZGljZUZpc2NhbGU+MTU2OTE3MzEwMDI8L0NvZGljZUZpc2NhbGU+CiAgICAgICAgICAgICAgICA8QW5hZ3JhZmljYT4KICAgICAgICAgICAgICAgICAgICA8RGVub21pbmF6aW9uZT5aVUNDSEVUIFNSTDwvRGVub21pbmF6aW9uZT4KICAgICAgICAgICAgICAgIDwvQW5hZ3JhZmljYT4KICAgICAgICAgICAgICAgIDxSZWdpbWVGaXNjYWxlPlJGMDE8L1JlZ2ltZUZpc2NhbGU+CiAgICAgICAgICAgIDwvRGF0aUFuYWdyYWZpY2k+CiAgICAgICAgICAgIDxTZWRlPgogICAgICAgICAgICAgICAgPEluZGlyaXp6bz5WSUFMRSBERUxMRSBOQVpJT05JIFVOSVRFIDM8L0luZGlyaXp6bz4KICAgICAgICAgICAgICAgIDxDQVA+MDAwNDY8L0NBUD4KICAgICAgICAgICAgICAgIDxDb211bmU+R3JvdHRhZmVycmF0YTwvQ29tdW5lPgogICAgICAgICAgICAgICAgPFByb3ZpbmNpYT5STTwvUHJvdmluY2lhPgogICAgICAgICAgICAgICAgPE5hemlvbmU+SVQ8L05hemlvbmU+CiAgICAgICAgICAgIDwvU2VkZT4KICAgICAgICA8L0NlZGVudGVQcmVzdGF0b3JlPgogICAgICAgIDxDZXNzaW9uYXJpb0NvbW1pdHRlbnRlPgogICAgICAgICAgICA8RGF0aUFuYWdyYWZpY2k+CiAgICAgICAgICAgICAgICA8SWRGaXNjYWxlSVZBPgogICAgICAgICAgICAgICAgICAgIDxJZFBhZXNlPklUPC9JZFBhZXNlPgogICAgICAgICAgICAgICAgICAgIDxJZENvZGljZT4xMTA2MDUwMTAwMTwvSWRDb2RpY2U+CiAgICAgICAgICAgICAgICA8L0lkRmlzY2FsZUlWQT4KICAgICAgICAgICAgICAgIDxDb2RpY2VGaXNjYWxlPjExMDYwNTAxMDAxPC9Db2RpY2VGaXNjYWxlPgogICAgICAgICAgICAgICAgPEFuYWdyYWZpY2E+CiAgICAgICAgICAgICAgICAgICAgPERlbm9taW5hemlvbmU+TUVESUNBIFNBTiBDQVJMTyBTUkw8L0Rlbm9taW5hemlvbmU+CiAgICAgICAgICAgICAgICA8L0FuYWdyYWZpY2E+CiAgICAgICAgICAgIDwvRGF0aUFuYWdyYWZpY2k+CiAgICAgICAgICAgIDxTZWRlPgogICAgICAgICAgICAgICAgPEluZGlyaXp6bz5WaWEgTWFmZmVvIFBhbnRhbGVvbmkgMTAgPC9JbmRpcml6em8+CiAgICAgICAgICAgICAgICA8Q0FQPjAwMDQ0PC9DQVA+CiAgICAgICAgICAgICAgICA8Q29tdW5lPkZyYXNjYXRpPC9Db211bmU+CiAgICAgICAgICAgICAgICA8UHJvdmluY2lhPlJNPC9Qcm92aW5jaWE+CiAgICAgICAgICAgICAgICA8TmF6aW9uZT5JVDwvTmF6aW9uZT4KICAgICAgICAgICAgPC9TZWRlPgogICAgICAgIDwvQ2Vzc2lvbmFyaW9Db21taXR0ZW50ZT4KICAgIDwvRmF0dHVyYUVsZXR0cm9uaWNhSGVhZGVyPgogICAgPEZhdHR1cmFFbGV0dHJvbmljYUJvZHk+CiAgICAgICAgPERhdGlHZW5lcmFsaT4KICAgICAgICAgICAgPERhdGlHZW5lcmFsaURvY3VtZW50bz4KICAgICAgICAgICAgICAgIDxUaXBvRG9jdW1lbnRvPlREMDE8L1RpcG9Eb2N1bWVudG8+CiAgICAgICAgICAgICAgICA8RGl2aXNhPkVVUjwvRGl2aXNhPgogICAgICAgICAgICAgICAgPERhdGE+MjAyMS0wMi0yMjwvRGF0YT4KICAgICAgICAgICAgICAgIDxOdW1lcm8+MDA2OTwvTnVtZXJvPgogICAgICAgICAgICAgICAgPEltcG9ydG9Ub3RhbGVEb2N1bWVudG8+MjEzLjUwPC9JbXBvcnRvVG90YWxlRG9jdW1lbnRvPgogICAgICAgICAgICA8L0RhdGlHZW5lcmFsaURvY3VtZW50bz4KICAgICAgICAgICAgPERhdGlDb250cmF0dG8+CiAgICAgICAgICAgICAgICA8SWREb2N1bWVudG8+NDc5LTIwMjE8L0lkRG9jdW1lbnRvPgogICAgICAgICAgICAgICAgPERhdGE+MjAyMS0wMi0xODwvRGF0YT4KICAgICAgICAgICAgPC9EYXRpQ29udHJhdHRvPgogICAgICAgIDwvRGF0aUdlbmVyYWxpPgogICAgICAgIDxEYXRpQmVuaVNlcnZpemk+CiAgICAgICAgICAgIDxEZXR0YWdsaW9MaW5lZT4KICAgICAgICAgICAgICAgIDxOdW1lcm9MaW5lYT4xPC9OdW1lcm9MaW5lYT4KICAgICAgICAgICAgICAgIDxEZXNjcml6aW9uZT5ESVNJTkZFWklPTkUgRSBERU9ET1JBWklPTkUgLSBpbnRlcnZlbnRvIGRlbCAxNyBmZWIgMjAyMQpDb250by9pIHBlciBpbCBib25pZmljbzoKSVQzNkwwODk1MTIxOTAwMDAwMDAwMzYxMTk0PC9EZXNjcml6aW9uZT4KICAgICAgICAgICAgICAgIDxRdWFudGl0YT4xLjAwPC9RdWFudGl0YT4KICAgICAgICAgICAgICAgIDxQcmV6em9Vbml0YXJpbz4xNzUuMDA8L1ByZXp6b1VuaXRhcmlvPgogICAgICAgICAgICAgICAgPFByZXp6b1RvdGFsZT4xNzUuMDA8L1ByZXp6b1RvdGFsZT4KICAgICAgICAgICAgICAgIDxBbGlxdW90YUlWQT4yMi4wMDwvQWxpcXVvdGFJVkE+CiAgICAgICAgICAgIDwvRGV0dGFnbGlvTGluZWU+CiAgICAgICAgICAgIDxEYXRpUmllcGlsb2dvPgogICAgICAgICAgICAgICAgPEFsaXF1b3RhSVZBPjIyLjAwPC9BbGlxdW90YUlWQT4KICAgICAgICAgICAgICAgIDxJbXBvbmliaWxlSW1wb3J0bz4xNzUuMDA8L0ltcG9uaWJpbGVJbXBvcnRvPgogICAgICAgICAgICAgICAgPEltcG9zdGE+MzguNTA8L0ltcG9zdGE+CiAgICAgICAgICAgIDwvRGF0aVJpZXBpbG9nbz4KICAgICAgICA8L0RhdGlCZW5pU2Vydml6aT4KICAgICAgICA8RGF0aVBhZ2FtZW50bz4KICAgICAgICAgICAgPENvbmRpemlvbmlQYWdhbWVudG8+VFAwMjwvQ29uZGl6aW9uaVBhZ2FtZW50bz4KICAgICAgICAgICAgPERldHRhZ2xpb1BhZ2FtZW50bz4KICAgICAgICAgICAgICAgIDxNb2RhbGl0YVBhZ2FtZW50bz5NUDA1PC9Nb2RhbGl0YVBhZ2FtZW50bz4KICAgICAgICAgICAgICAgIDxEYXRhUmlmZXJpbWVudG9UZXJtaW5pUGFnYW1lbnRvPjIwMjEtMDItMjI8L0RhdGFSaWZlcmltZW50b1Rlcm1pbmlQYWdhbWVudG8+CiAgICAgICAgICAgICAgICA8R2lvcm5pVGVybWluaVBhZ2FtZW50bz4wPC9HaW9ybmlUZXJtaW5pUGFnYW1lbnRvPgogICAgICAgICAgICAgICAgPERhdGFTY2FkZW56YVBhZ2FtZW50bz4yMDIxLTAyLTIyPC9EYXRhU2NhZGVuemFQYWdhbWVudG8+CiAgICAgICAgICAgICAgICA8SW1wb3J0b1BhZ2FtZW50bz4yMTMuNTA8L0ltcG9ydG9QYWdhbWVudG8+CiAgICAgICAgICAgICAgICA8SUJBTj5JVDM2TDA4OTUxMjE5MDAwMDAwMDAzNjExOTQ8L0lCQU4+CiAgICAgICAgICAgIDwvRGV0dGFnbGlvUGFnYW1lbnRvPgogICAgICAgIDwvRGF0aVBhZ2FtZW50bz4KICAgIDwvRmF0dHVyYUVsZXR0cm9uaWNhQm9keT4KPC9uczM6RmF0dHVyYUVsZXR0cm9uaWNhPgo="
        ' Builds the same single-object body that InviaFileFattura posts, but uses the embedded
        ' sample document instead of a file read from disk.
        Dim requestData = $"{{""FileName"":"""",""Base64Content"":""{str_b64}""}}"
        Dim res = GenericREST_Function("InviaDocumentoSingolo", requestData)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_B03_RemoveDocumento()
        ' The numeric id is converted to bare text, as in the other calls that pass an Integer.
        Dim res = GenericREST_Function("RemoveDocumento", 105830)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_C01_DocumentiEmessi()
        ' The payload holds a set of search flags and values together with a date range, and is
        ' sent exactly as written.
        Const requestData As String = "{""Destinatario"":  0,""RicercaPerDocumentiEliminabili"":false,""RicercaPerStato"":false,""RicercaPerStatoCiclo"":false,""Stato"":0,""StatoCiclo"":0,""RicercaPerTipo"":false,""TipoDocumento"":null,""DataFinale_Iso8601"":""2021-12-31T23:59:59Z"",""DataIniziale_Iso8601"":""2021-12-1T00:00:00Z"", ""IntervalloDate"":  true}"
        Dim res = GenericREST_Function("Info_DocEmessi", requestData)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_C02_DocumentiEmessoSingolo()
        Dim res = GenericREST_Function("Info_DocEmessoSingolo", 205830)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_C03_DocEmessoSingoloByNomeFile()
        ' The file name goes through GenericREST_Function2, so it is sent as a quoted JSON string.
        Dim res = GenericREST_Function2("Info_DocEmessoSingoloByNomeFile", "IT02695070785_05MUK.xml")
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_C04_Output_DocEmessi()
        Const requestData As String = "{""Id"":105830,""Tipo"":4}"
        Dim res = GenericREST_Function("Output_DocEmessi", requestData)
        ' Indexing assumes the reply is a JSON object. A null reply after a failed call, or a bare
        ' status code, throws here, and this sub has no Try to catch it.
        Dim base64_string As String = res("Base64Content").ToString()
        ' FromBase64String throws FormatException if the content is not valid Base64. Nothing is
        ' written in that case.
        Dim bytes = Convert.FromBase64String(base64_string)
        ' WriteAllBytes creates the file or overwrites an existing one at the fixed path. It
        ' throws if the folder does not exist.
        System.IO.File.WriteAllBytes("C:\Users\operatore\OneDrive\Desktop\Test API FE\FileBase64.html", bytes)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_D01_InfoDocRicevuti()
        Const requestData As String = "{""DataFinale_Iso8601"":""2021-12-31T23:59:59Z"",""DataIniziale_Iso8601"":""2021-12-1T00:00:00Z"", ""IntervalloDate"":  true}"
        Dim res = GenericREST_Function("Info_DocRicevuti", requestData)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_D02_DocRicevutoSingolo()
        Dim res = GenericREST_Function("Info_DocRicevutoSingolo", 118879)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_D03_DocRicevutoSingoloByIdSdI()
        Dim res = GenericREST_Function("Info_DocRicevutoSingoloByIdSdI", "6448517837")
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_D04_Output_DocRicevuti()
        Const requestData As String = "{""Id"":118879,""Tipo"":4}"
        ' Same flow as Utente_C04_Output_DocEmessi, but for received documents: the Base64 reply
        ' content is decoded and written to a fixed local file.
        Dim res = GenericREST_Function("Output_DocRicevuti", requestData)
        Dim base64_string As String = res("Base64Content").ToString()
        Dim bytes = Convert.FromBase64String(base64_string)
        System.IO.File.WriteAllBytes("C:\Output.html", bytes)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_E01_MassiveDownload_SendRequest()
        ' Sends a request for a bulk download; the JSON is written by hand, so its fields must
        ' match the service exactly.
        Const requestData As String = "{""DataFinale_Iso8601"":""2021-12-31T23:59:59Z"",""DataIniziale_Iso8601"":""2021-12-1T00:00:00Z"",""Formato"":1,""Tipo"":0}"
        Dim res = GenericREST_Function("MassiveDownload_SendRequest", requestData)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_E02_MassiveDownload_GetProcessed()
        Dim res = GenericREST_Function("MassiveDownload_GetProcessed", Nothing)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_E03_MassiveDownload_GetProcessedSingolo()
        Dim res = GenericREST_Function("MassiveDownload_GetProcessedSingolo", 2502)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_E04_MassiveDownload_GetFile()
        ' Runs the same operation that RiceviFatturePassive uses. Here the Base64 content is
        ' decoded and saved as an archive file instead of being copied as text into a .OK file.
        Dim res = GenericREST_Function("MassiveDownload_GetFile", 2502)
        Dim base64_string As String = res("Base64Content").ToString()
        Dim bytes = Convert.FromBase64String(base64_string)
        System.IO.File.WriteAllBytes("C:\Blocco.zip", bytes)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_F01_Conservazione_GetInfoPacchetti()
        Const requestData As String = "{""AnnoFinale"":2021,""AnnoIniziale"":2021,""RicercaPerIntervallo"":true,""RicercaPerTipo"":true,""Tipo"":1}"
        Dim res = GenericREST_Function("Conservazione_GetInfoPacchetti", requestData)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_F02_Conservazione_GetInfoPacchettoSingolo()
        ' The package identifier is a string, so it goes through GenericREST_Function2 and is sent
        ' quoted.
        Dim res = GenericREST_Function2("Conservazione_GetInfoPacchettoSingolo", "pda:44171665588905455_783972")
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_F03_Conservazione_GetPacchetto()
        ' Fetches one package by identifier, decodes its Base64 content to a fixed archive file,
        ' and ends without a debugger stop.
        Dim res = GenericREST_Function2("Conservazione_GetPacchetto", "pda:19059883044370525_964009")
        Dim base64_string As String = res("Base64Content").ToString()
        Dim bytes = Convert.FromBase64String(base64_string)
        System.IO.File.WriteAllBytes("C:\Conservazione.zip", bytes)
    End Sub
    Public Sub Utente_G01_Stat_CountUsedDocuments()
        Dim res = GenericREST_Function("Stat_CountUsedDocuments", Nothing)
        System.Diagnostics.Debugger.Break()
    End Sub
    Public Sub Utente_G02_Stat_CountUsedDocumentsByDate()
        Const requestData As String = "{""DataFinale_Iso8601"":""2021-12-31T23:59:59Z"",""DataIniziale_Iso8601"":""2021-12-01T00:00:00Z"",""IntervalloDate"":true}"
        Dim res = GenericREST_Function("Stat_CountUsedDocumentsByDate", requestData)
        System.Diagnostics.Debugger.Break()
    End Sub
    ''' <summary>
    ''' Serializes any value to JSON before posting, so strings arrive quoted and escaped. For
    ''' example, "a.xml" is sent as "\"a.xml\"" and 5 as "5". Callers that pass already-built JSON
    ''' text must use GenericREST_Function directly, or the text would be quoted a second time.
    ''' </summary>
    Private Function GenericREST_Function2(funcName As String, ByVal data As Object) As Object
        Dim serializer As New JavaScriptSerializer()
        Dim requestData As String = serializer.Serialize(data)
        Return GenericREST_Function(funcName, requestData)
    End Function
    ''' <summary>
    ''' Posts jsonString to one operation and returns the deserialized reply. The reply is a
    ''' Dictionary(Of String, Object) for a JSON object, an Object() for a JSON array, or the HTTP
    ''' status code when the body is empty. On any exception it returns Nothing and stores "NOK:"
    ''' plus the message in RISPOSTA_FUNZ_REST.
    ''' </summary>
    Public Function GenericREST_Function(funcName As String, ByVal jsonString As String) As Object
        ' The status is reset before the Try, so a failure left over from an earlier call cannot
        ' leak into this one. Only the Catch blocks below change it again.
        RISPOSTA_FUNZ_REST = "OK:"
        Try
            ' The operation name becomes the last path segment of the configured service address.
            Dim requestURL As String = $"{SERVER_REST}{funcName}"
            Dim request = CType(WebRequest.Create(New Uri(requestURL)), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            ' The header value comes from GetAuthString on every request. Credentials are read
            ' each time, and nothing is cached between calls.
            request.Headers.Add("Authorization", GetAuthString())
            ' Nothing and "" both take this branch. An Integer argument has already been converted
            ' to non-empty text and takes the Else branch.
            If String.IsNullOrEmpty(jsonString) Then
                ' With no payload, the body is the text of the request's own header collection.
                ' The POST therefore always carries a body whose length matches ContentLength.
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(Convert.ToString(request.Headers))
                ' ContentLength must be set before GetRequestStream. Setting it after the request
                ' has started throws InvalidOperationException.
                request.ContentLength = bytes.Length
                Dim os = request.GetRequestStream()
                os.Write(bytes, 0, bytes.Length)
                os.Close()
            Else
                Dim bytes = Encoding.UTF8.GetBytes(jsonString)
                request.ContentLength = bytes.Length
                Dim os = request.GetRequestStream()
                os.Write(bytes, 0, bytes.Length)
                os.Close()
            End If
            ' GetResponse throws WebException for non-success HTTP statuses and for network
            ' failures. Those cases skip the parsing below and are handled by the first Catch.
            Dim resp = CType(request.GetResponse(), HttpWebResponse)
            Dim result = String.Empty
            Using sr = New StreamReader(resp.GetResponseStream())
                result = sr.ReadToEnd()
            End Using
            If (String.IsNullOrEmpty(result)) Then
                ' The boxed HttpStatusCode is returned instead of Nothing, so an empty success
                ' reply can be told apart from a failure. Callers that index the result by key
                ' will throw on it.
                Return resp.StatusCode
            End If
            Dim ser As JavaScriptSerializer = New JavaScriptSerializer()
            ' The default JavaScriptSerializer limit is 2,097,152 characters. Raising it to
            ' Integer.MaxValue lets large Base64 payloads, such as downloaded archives,
            ' deserialize without an exception.
            ser.MaxJsonLength = Integer.MaxValue
            Return ser.DeserializeObject(result)

        Catch wEx As WebException
            ' WebException must be caught before the general Exception. The reverse order would
            ' send web errors to the general handler and leave this block unreachable.
            VisualizzaErrori("Web  exception", wEx.Message)
            RISPOSTA_FUNZ_REST = "NOK:" & wEx.Message
            Return Nothing
        Catch ex As Exception
            VisualizzaErrori("errore", ex.Message)
            ' Any other failure, including malformed JSON in the reply or a bad URL, is reported
            ' the same way. Callers can rely only on the "NOK:" prefix, not on the kind of error.
            RISPOSTA_FUNZ_REST = "NOK:" & ex.Message
            Return Nothing
        End Try
    End Function
End Module
