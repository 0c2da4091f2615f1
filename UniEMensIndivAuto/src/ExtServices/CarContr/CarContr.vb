' Looks up missing CaratteristicheContributive (CC) for the positions in a validated UniEMens XML
' file and merges them in with an XSLT transform. CarContrOK drives the run. CaricaFileCarContr
' starts the service lookup only when the interrogation file has a RootCall/WS_CarContr node.
' CaricaFileCarContrWCF_NEW then gathers every Matricola and month lacking CC data, requests them
' in one call (DB2 first, then SQL) through CallCCService, and writes the answers to CarContr.xml.
' On success InserisciCarContr_Uni runs the XSLT; otherwise the input file is used unchanged, and
' a failed transform produces an error dataset of positions still lacking CSC. _ccErrMsg is shared
' state: the lookup clears it on entry, failing steps append timestamped messages, and any left at
' the end are written to the CC log and turn the run into an error.
Imports System.Net
Imports System.Threading
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.ServiceModel

Imports PlainLogger.PlainLogger
Imports ErrorHandler

Namespace ExtServices.CarContr
    Partial Friend Class CarContr
        Inherits CarContrBase

        ''' <summary>
        ''' Timestamped error messages gathered during the service lookup. They are cleared on entry
        ''' to CaricaFileCarContrWCF_NEW and again whenever a SQL-sourced call returns data, so only
        ''' failures since the last good answer remain. CCErrMsg hands out this same list instance,
        ''' so a caller holding it sees later additions and clears.
        ''' </summary>
        Private _ccErrMsg As List(Of String)
        Public ReadOnly Property CCErrMsg() As List(Of String)
            Get
                Return _ccErrMsg
            End Get
        End Property

        ''' <summary>
        ''' The list is created once here, so every method can Add or Clear it without a null check.
        ''' </summary>
        Public Sub New()
            _ccErrMsg = New List(Of String)
        End Sub

        ''' <summary>
        ''' True when the file holds at least one PosContributiva whose Matricola has no
        ''' CaratteristicheContributive/CSC, meaning some position still needs CC data. The whole
        ''' document is loaded again on every call through GetNodesAssenti.
        ''' </summary>
        Public Overrides Function AssentiCC(ByVal inputFilePath As String) As Boolean
            Dim hasAssentiCC As Boolean

            If GetNodesAssenti(inputFilePath).Count > 0 Then
                hasAssentiCC = True
            Else
                hasAssentiCC = False
            End If

            Return hasAssentiCC
        End Function

        ''' <summary>
        ''' Returns an iterator over the Matricola of each position lacking a CSC. The iterator
        ''' reads from a freshly loaded document. A missing or malformed file makes the
        ''' XPathDocument constructor throw to the caller.
        ''' </summary>
        Protected Overrides Function GetNodesAssenti(ByVal inputFilePath As String) As XPathNodeIterator
            Dim xpathDoc As XPathDocument
            Dim xpathNav As XPathNavigator
            Dim xpathExpression As XPathExpression

            xpathDoc = New XPathDocument(inputFilePath)
            xpathNav = xpathDoc.CreateNavigator()

            xpathExpression = xpathNav.Compile("*//PosContributiva[not(CaratteristicheContributive/CSC)]/Matricola")
            Return xpathNav.Select(xpathExpression)
        End Function

        ''' <summary>
        ''' Applies the stylesheet at nomefileXSLTCC to the validated file and writes the result to
        ''' nomefileCC as tab-indented UTF-8 with an XML declaration. The result is the transform's
        ''' own success flag. An exception is logged, forces the result to False and is handed to
        ''' Handler.Raise.
        ''' </summary>
        Protected Overrides Function InserisciCarContr_Uni(ByVal nomefileCC As String, ByVal nomefileXSLTCC As String, ByVal fileValidato As String) As Boolean
            Dim myXMLwriter As XmlWriter = Nothing
            Dim settings As XmlWriterSettings
            Dim trasfXML As Validatore.New2005.Transform = Nothing
            Dim esito As Boolean
            Const METHOD_NAME As String = "InserisciCarContr_Uni"

            Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (nomefileCC={0}, nomefileXSLTCC={1}, fileValidato={2})", nomefileCC, nomefileXSLTCC, fileValidato))
            Try
                ' Leggo trasformo e carico il file UniEMens in tabelle
                settings = New XmlWriterSettings
                settings.Indent = True
                settings.IndentChars = ControlChars.Tab
                settings.OmitXmlDeclaration = False
                settings.Encoding = System.Text.Encoding.UTF8
                ' XmlWriter.Create opens and truncates nomefileCC at once, so the output file
                ' exists even when the transform then fails; CarContrOK reads that partial file
                ' back for its error dataset.
                myXMLwriter = XmlWriter.Create(nomefileCC, settings)

                ' Effettuo la trasformazione... 
                trasfXML = New Validatore.New2005.Transform(nomefileXSLTCC)
                If Not IsNothing(trasfXML) Then
                    ' TransformXML reports failure through its Boolean result rather than by
                    ' throwing. False makes CarContrOK build the error dataset from whatever was
                    ' written to nomefileCC.
                    If trasfXML.TransformXML(fileValidato, myXMLwriter) Then
                        esito = True
                    Else
                        ' Se c'è stato un qualsiasi problema nella trasformazione, ritorno false in modo da interrompere l'elaborazione
                        esito = False
                    End If
                End If

                ' Closing here flushes the output before the method returns. Clearing the
                ' reference stops the Finally block from closing it a second time; after an
                ' exception the Finally does the closing instead.
                myXMLwriter.Close()
                myXMLwriter = Nothing
            Catch ex As Exception
                Log(LOG_LEVEL.ERROR, ex)
                esito = False
                ' Inside a Catch the legacy Err object carries the caught exception's number,
                ' source and description, which is what is forwarded. esito is already False, so
                ' the method returns False if Raise returns.
                Handler.Raise(True, Err.Number, METHOD_NAME & "-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
            Finally
                If Not myXMLwriter Is Nothing Then myXMLwriter.Close()
                If Not trasfXML Is Nothing Then
                    ' The transformer is disposed on every path, whether the transform succeeded,
                    ' failed or threw.
                    trasfXML.Dispose()
                End If
            End Try
            Log(LOG_LEVEL.INFO, String.Format("Fine metodo (esito={0})", esito))

            Return esito
        End Function

        ''' <summary>
        ''' Gate for the service lookup: it runs only when the file at
        ''' xi.Ambiente.File_InterrogazioneCCPath has a RootCall/WS_CarContr node; otherwise nothing
        ''' is fetched and the result is False. serviceResponsePath is passed ByRef so the caller
        ''' receives the CarContr.xml path set by CaricaFileCarContrWCF_NEW.
        ''' </summary>
        Protected Overrides Function CaricaFileCarContr(xi As XmlInterface.UniEMensIndivAutoInterface, ByVal fileValidato As String, ByRef serviceResponsePath As String) As Boolean
            Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (fileValidato={0}, serviceResponsePath={1})", fileValidato, serviceResponsePath))
            Dim esito As Boolean = True

            If HasNode(xi.Ambiente.File_InterrogazioneCCPath, "RootCall/WS_CarContr") Then
                esito = CaricaFileCarContrWCF_NEW(xi, fileValidato, serviceResponsePath)
            Else
                esito = False
                Log(LOG_LEVEL.INFO, String.Format("Ricerca nodo RootCall/WS_CarContr FALLITA! (esito={0})", esito))
            End If

            Log(LOG_LEVEL.INFO, String.Format("Fine metodo (esito={0})", esito))
            Return esito
        End Function

        ''' <summary>
        ''' Entry point of the CC step, with three outcomes. Lookup and transform both succeed:
        ''' True, and nomefileCC is the transformed file. Lookup returns False (no WS_CarContr node,
        ''' nothing to request, no usable answer or a caught error): True, and nomefileCC is
        ''' replaced by inputFilePath so processing continues on the untouched file. Lookup succeeds
        ''' but the transform fails: False, and an error dataset is saved.
        ''' </summary>
        Public Overrides Function CarContrOK(ByVal xi As XmlInterface.UniEMensIndivAutoInterface, ByVal inputFilePath As String, ByRef nomefileCC As String) As Boolean
            Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (inputFilePath={0}, nomefileCC={1})", inputFilePath, nomefileCC))
            Dim retValue As Boolean
            Dim serviceResponsePath As String = ""
            Dim ds As DataSet

            retValue = CaricaFileCarContr(xi, inputFilePath, serviceResponsePath)
            If retValue Then
                ' nomefileCC, as passed in by the caller, is the output path of the transform, so
                ' it must already name a writable file.
                retValue = InserisciCarContr_Uni(nomefileCC, XSLTUniemensCCPath, inputFilePath)
            Else
                ' With no service data the input file stands in as the CC file and the step counts
                ' as passed, so callers always read the result from nomefileCC.
                nomefileCC = inputFilePath
                retValue = True
            End If
            ' Reached only when the transform failed. The matricole still lacking CSC are read
            ' back from the partial nomefileCC and saved as XML at CCErrorResponsePath.
            If Not retValue Then
                ds = GetDataSetErrori(nomefileCC)
                SaveDataSetNodiAssenti(ds, CCErrorResponsePath)
            End If

            Log(LOG_LEVEL.INFO, String.Format("Fine metodo (esito={0}, nomefileCC={1})", retValue, nomefileCC))
            Return retValue
        End Function

        ''' <summary>
        ''' Loads the DataSet XML at dsPath, such as the one written by SaveDataSetNodiAssenti, and
        ''' returns it typed as Object as the override requires, so callers must cast it back to
        ''' DataSet.
        ''' </summary>
        Public Overrides Function GetDataSetNodiAssenti(ByVal dsPath As String) As Object
            Dim ds As DataSet

            ds = New DataSet
            ds.ReadXml(dsPath)

            Return ds
        End Function

        Public Overrides Sub SaveDataSetNodiAssenti(ByVal ds As DataSet, ByVal dsPath As String)
            ' WriteXml with only a path writes the data without an inline schema, so columns are
            ' read back as inferred text.
            ds.WriteXml(dsPath)
        End Sub

        ''' <summary>
        ''' Produce un DataSet contenente le informazioni delle matricole per le quali non sono stati 
        ''' trovati CC.
        ''' </summary>
        Private Function GetDataSetErrori(nomefileCC As String) As DataSet
            Dim dsReturn As DataSet
            Dim dtCC As DataTable
            Dim iteratorNewCC As XPathNodeIterator
            Dim matricola As String, annoMeseDenuncia As String, anno As String, mese As String

            ' The table is named PosContributiva, the same row element name the service response
            ' file uses. It has no key, so a repeated Matricola and period gives repeated rows.
            dsReturn = New DataSet
            dtCC = New DataTable
            dtCC.TableName = "PosContributiva"
            dtCC.Columns.Add("Matricola", GetType(String))
            dtCC.Columns.Add("Anno", GetType(String))
            dtCC.Columns.Add("Mese", GetType(String))

            iteratorNewCC = GetNodesAssenti(nomefileCC)
            While iteratorNewCC.MoveNext
                matricola = iteratorNewCC.Current.ToString()
                ' AnnoMeseDenuncia is taken two levels up from the Matricola, from the element
                ' that contains its PosContributiva.
                annoMeseDenuncia = iteratorNewCC.Current.SelectSingleNode("../../AnnoMeseDenuncia").ToString()
                ' Pairs with an empty Matricola or period are skipped.
                If matricola <> "" And annoMeseDenuncia <> "" Then
                    ' The period is split by position, skipping the separator at position 5. For
                    ' example, 'YYYY-MM' gives Anno 'YYYY' from characters 1 to 4 and Mese 'MM'
                    ' from characters 6 and 7.
                    anno = Mid(annoMeseDenuncia, 1, 4)
                    mese = Mid(annoMeseDenuncia, 6, 2)
                    dtCC.Rows.Add(matricola, anno, mese)
                End If
            End While

            dsReturn.Tables.Add(dtCC)
            Return dsReturn
        End Function

        ''' <summary>
        ''' Builds the request table: string columns Matricola and AnnoMeseGiorno that together form
        ''' the primary key. Adding a pair that is already present therefore raises a constraint
        ''' exception, which RiempiTabella catches to drop duplicate requests. On failure it logs,
        ''' calls Handler.Raise and, if that returns, returns Nothing.
        ''' </summary>
        Private Function ImpostaTabella() As DataTable
            Dim myTable As DataTable
            Dim myKeyCol(2) As DataColumn
            Dim myNewCol As DataColumn

            myTable = New DataTable

            Try
                'matricola
                myNewCol = New DataColumn()
                myNewCol.DataType = System.Type.GetType("System.String")
                myNewCol.ColumnName = "Matricola"
                myTable.Columns.Add(myNewCol)
                myKeyCol(0) = myNewCol

                'annomesegiorno
                myNewCol = New DataColumn()
                myNewCol.DataType = System.Type.GetType("System.String")
                myNewCol.ColumnName = "AnnoMeseGiorno"
                myTable.Columns.Add(myNewCol)
                myKeyCol(1) = myNewCol

                ' The composite key is what makes the same Matricola and month, found in several
                ' sections of the file, be requested only once.
                myTable.PrimaryKey = myKeyCol
            Catch ex As Exception
                Log(LOG_LEVEL.ERROR, ex)
                myTable = Nothing
                Handler.Raise(True, Err.Number, "ImpostaTabella-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
            End Try

            Return myTable
        End Function

        ''' <summary>
        ''' Rebinds the caller's variable to a new table laid out like the service answer: the first
        ''' twelve columns of dtRisposta in CaricaFileCarContrWCF_NEW, without CodiceFiscaleAzienda
        ''' and DataRichiesta. Unlike dtRisposta it is typed, with Decorrenza as DateTime,
        ''' TipoCessazione as Int32 and the rest as String. Any table passed in is discarded.
        ''' </summary>
        Private Sub ImpostaStrutturaDataSetNew(ByRef myTBCC As DataTable)
            Dim myNewCol As DataColumn

            Log(LOG_LEVEL.INFO, "Inizio metodo")

            myTBCC = New DataTable
            'creo le colonne della tabella DbCarContr
            'matricola
            myNewCol = New DataColumn()
            myNewCol.DataType = System.Type.GetType("System.String")
            myNewCol.ColumnName = "Matricola"
            myTBCC.Columns.Add(myNewCol)

            ' Questo campo è denominato AnnoMese ma contiene AnnoMeseGiorno
            'annomesegiorno
            myNewCol = New DataColumn()
            myNewCol.DataType = System.Type.GetType("System.String")
            myNewCol.ColumnName = "AnnoMese"
            myTBCC.Columns.Add(myNewCol)

            myNewCol = New DataColumn()
            myNewCol.DataType = System.Type.GetType("System.String")
            myNewCol.ColumnName = "CSC"
            myTBCC.Columns.Add(myNewCol)

            myNewCol = New DataColumn()
            myNewCol.DataType = System.Type.GetType("System.String")
            myNewCol.ColumnName = "StringaCA"
            myTBCC.Columns.Add(myNewCol)

            myNewCol = New DataColumn()
            myNewCol.DataType = System.Type.GetType("System.String")
            myNewCol.ColumnName = "ISTAT"
            myTBCC.Columns.Add(myNewCol)

            myNewCol = New DataColumn()
            myNewCol.DataType = System.Type.GetType("System.String")
            myNewCol.ColumnName = "SedeZonale"
            myTBCC.Columns.Add(myNewCol)

            myNewCol = New DataColumn()
            myNewCol.DataType = System.Type.GetType("System.String")
            myNewCol.ColumnName = "SedeCompetente"
            myTBCC.Columns.Add(myNewCol)

            myNewCol = New DataColumn()
            myNewCol.DataType = System.Type.GetType("System.String")
            myNewCol.ColumnName = "TipoAccentramento"
            myTBCC.Columns.Add(myNewCol)

            myNewCol = New DataColumn()
            myNewCol.DataType = System.Type.GetType("System.DateTime")
            myNewCol.ColumnName = "Decorrenza"
            myTBCC.Columns.Add(myNewCol)

            myNewCol = New DataColumn()
            myNewCol.DataType = System.Type.GetType("System.Int32")
            myNewCol.ColumnName = "TipoCessazione"
            myTBCC.Columns.Add(myNewCol)

            myNewCol = New DataColumn()
            myNewCol.DataType = System.Type.GetType("System.String")
            myNewCol.ColumnName = "DataCessazione"
            myTBCC.Columns.Add(myNewCol)

            myNewCol = New DataColumn()
            myNewCol.DataType = System.Type.GetType("System.String")
            myNewCol.ColumnName = "RaccUL"
            myTBCC.Columns.Add(myNewCol)


            Log(LOG_LEVEL.INFO, "Fine metodo")
            Return

        End Sub

        ''' <summary>
        ''' Removes a CarContr.xml left in xi.Ambiente.Folder_CarContrPath by an earlier run.
        ''' File.Delete does not throw for a file that is already absent, so that case returns True;
        ''' the result is True only if the file is gone afterwards. A failure, such as a missing
        ''' folder or a file in use, is logged and added to _ccErrMsg, and the method returns False.
        ''' </summary>
        Public Overrides Function DeleteServiceResponseFile(xi As XmlInterface.UniEMensIndivAutoInterface) As Boolean
            Log(LOG_LEVEL.INFO, "Inizio metodo")
            Dim esito As Boolean = False
            Dim serviceResponseFolder As String = xi.Ambiente.Folder_CarContrPath
            Dim serviceResponsePath As String = System.IO.Path.Combine(serviceResponseFolder, "CarContr.xml")

            Try
                System.IO.File.Delete(serviceResponsePath)
                esito = Not System.IO.File.Exists(serviceResponsePath)
            Catch ex As Exception
                Log(LOG_LEVEL.ERROR, ex)
                ' Message format used throughout the class: timestamp yyyyMMdd-HHmmss.fff, a
                ' slash, the name of the running method taken from a StackFrame, then the text.
                ' Messages added here are wiped if CaricaFileCarContrWCF_NEW runs afterwards,
                ' because it clears the list on entry.
                _ccErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & (New StackFrame).GetMethod().Name & " -- Si è verificato un errore durante il tentativo di cancellazione preventiva del file " & serviceResponsePath & " (" & ex.Message & ")")
            End Try

            Log(LOG_LEVEL.INFO, "Fine metodo")
            Return esito
        End Function

        ''' <summary>
        ''' Stricter than IsNumeric: the value must pass IsNumeric and also contain no space, dot or
        ''' comma, so numbers with separators or decimals are refused. For example, '7' gives True,
        ''' while '7.5', '7,5' and ' 7' give False. UpdateCA uses it on the first character of each
        ''' pair.
        ''' </summary>
        Private Function MyIsNumeric(ByVal Valore As Object) As Boolean
            Dim res As Boolean
            Dim iPos As Integer

            res = True

            If IsNumeric(Valore) Then
                iPos = InStr(Valore, " ")
                If iPos = 0 Then
                    iPos = InStr(Valore, ".")
                    If iPos = 0 Then
                        iPos = InStr(Valore, ",")
                        If iPos > 0 Then
                            res = False
                        End If
                    Else
                        res = False
                    End If
                Else
                    res = False
                End If
            Else
                res = False
            End If

            MyIsNumeric = res

        End Function

        ''' <summary>
        ''' Si assicura che le StringheCA siano ben formate e coerenti con l'UniEMens, 
        ''' </summary>
        ''' <param name="stringaCA">La StringaCA da elaborare per renderla compatibile con l'ambiente</param>
        Private Function UpdateCA(ByVal stringaCA As String) As String
            Dim myStr As String = ""
            Dim strProvvisoria As String = ""
            Dim i As Integer
            Dim bInteger As Boolean
            Dim bString As Boolean
            Dim length_stringaCA As Integer

            Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (stringaCA={0})", stringaCA))
            i = 1
            If stringaCA <> "" Then
                ' Number of two-character pairs, taken from the trimmed length. Assigning the
                ' Double quotient to an Integer rounds half to even: length 5 gives 2 pairs and
                ' length 7 gives 4. In the length-7 case the fourth read returns a single
                ' character, which the length check below skips.
                length_stringaCA = Len(Trim(stringaCA)) / 2
                ' k only counts passes; i holds the 1-based start of the current pair and advances
                ' by 2 at the end of each pass.
                For k As Integer = i To length_stringaCA
                    strProvvisoria = ""
                    ' Each pair is trimmed and upper-cased before the checks. So '1b' becomes '1B'
                    ' and is kept, while ' X' becomes 'X' and fails the length test.
                    strProvvisoria = Mid(stringaCA, i, 2).Trim()
                    strProvvisoria = strProvvisoria.ToUpper

                    ' A pair is kept only if it has exactly two characters, the first passes
                    ' MyIsNumeric and the second falls between A and Z. For example, '1A2B XY3'
                    ' splits into '1A', '2B', ' X' and 'Y3', and only '1A,2B' survives.
                    If strProvvisoria.Length = 2 Then
                        bString = True
                        bInteger = MyIsNumeric(Mid(strProvvisoria, 1, 1))
                        If Mid(strProvvisoria, 2, 1).ToUpper < "A" Or Mid(strProvvisoria, 2, 1).ToUpper > "Z" Then
                            bString = False
                        End If
                        If bInteger And bString Then
                            myStr = myStr & strProvvisoria & ","
                        End If
                    End If

                    i = i + 2
                Next
                ''eventualmente tolgo l'ultima virgola in myStr

            End If
            ' Drops the trailing comma that follows the last kept pair. If nothing was kept, the
            ' result is an empty string; this includes an empty or Nothing input, because Nothing
            ' compares equal to "" in VB.
            If myStr.Length > 0 Then
                myStr = Left(myStr, myStr.Length - 1)
            End If

            Log(LOG_LEVEL.INFO, String.Format("Fine metodo (rc={0})", myStr))
            Return myStr

        End Function

        ''' <summary>
        ''' Collects every Matricola and first-of-month pair needing CC data from four sections of
        ''' the validated file, requests them all in one service call, and writes the answers to
        ''' CarContr.xml in xi.Ambiente.Folder_CarContrPath. Returns True only if that file exists
        ''' after writing. An empty request, no usable answer or a caught error gives False.
        ''' serviceResponsePath is set ByRef near the start, so the caller gets the path even on
        ''' failure.
        ''' </summary>
        Private Function CaricaFileCarContrWCF_NEW(xi As XmlInterface.UniEMensIndivAutoInterface, ByVal fileValidato As String, ByRef serviceResponsePath As String) As Boolean
            Const METHOD_NAME As String = "CaricaFileCarContr"
            Dim bContinue As Boolean
            Dim serviceResponseFolder As String


            Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (fileValidato={0}, serviceResponsePath={1})", fileValidato, serviceResponsePath))
            ' Clearing first makes the final _ccErrMsg check reflect this run only, dropping
            ' messages left by DeleteServiceResponseFile or an earlier call.
            _ccErrMsg.Clear()

            Try
                serviceResponseFolder = xi.Ambiente.Folder_CarContrPath
                serviceResponsePath = System.IO.Path.Combine(serviceResponseFolder, "CarContr.xml")


                ' Verifica se la cartella di appoggio esiste
                If System.IO.Directory.Exists(serviceResponseFolder) Then
                    bContinue = True
                Else
                    bContinue = False
                    ' Without the folder the response file cannot be written. bContinue stays
                    ' False, so every later step is skipped and the method returns False after the
                    ' message box.
                    MsgBox("Impossibile creare la cartella di appoggio" & serviceResponseFolder, MsgBoxStyle.Critical)
                End If

                Dim xpathDoc As XPathDocument
                Dim xpathExpression As XPathExpression
                Dim xpathNav As XPathNavigator
                Dim iteratorNewCC As XPathNodeIterator

                If bContinue Then
                    xpathDoc = New XPathDocument(fileValidato)
                    xpathNav = xpathDoc.CreateNavigator()

                    'cerco le matricole con periodi aperti, cioè quelle per cui non ho le caratteristiche contributive
                    xpathExpression = xpathNav.Compile("*//Azienda/PosContributiva[not(CaratteristicheContributive/CSC)]/Matricola")
                    iteratorNewCC = xpathNav.Select(xpathExpression)
#Disable Warning BC42104 ' La variabile "iteratorNewCC" viene utilizzata prima dell'assegnazione di un valore. Nei risultati potrebbe verificarsi un'eccezione di runtime.
                    If Not IsNothing(iteratorNewCC) Then
#Enable Warning BC42104 ' La variabile "iteratorNewCC" viene utilizzata prima dell'assegnazione di un valore. Nei risultati potrebbe verificarsi un'eccezione di runtime.
                        ' These Count checks only ever set bContinue to True, never False. An
                        ' empty selection therefore leaves the flag as the folder check set it,
                        ' and the loop that follows simply runs zero times.
                        If (iteratorNewCC.Count > 0) Then
                            bContinue = True
                        End If
                    End If
                End If

                Dim myTBCC As DataTable   ' datatable con le caratteristiche contributive
                Dim myMatricola As String
                Dim myYearMonth As String
                Dim myAnnoMeseGiorno As String

                If bContinue Then
                    ' Duplicates are filtered as rows are added, because ImpostaTabella keys the
                    ' table on the pair.
                    myTBCC = ImpostaTabella()

                    While iteratorNewCC.MoveNext

                        myMatricola = iteratorNewCC.Current.ToString()
                        myYearMonth = iteratorNewCC.Current.SelectSingleNode("../../AnnoMeseDenuncia").ToString()
                        If myMatricola <> "" And myYearMonth <> "" Then
                            ' Period key: year (characters 1 to 4) plus month (characters 6 and 7)
                            ' plus '01', so 'YYYY-MM' becomes 'YYYYMM01'. RiempiTabella takes it
                            ' as Integer, so the text is converted here at the call, outside
                            ' RiempiTabella's Try; a non-numeric period throws to the outer Catch.
                            myAnnoMeseGiorno = Mid(myYearMonth, 1, 4) + Mid(myYearMonth, 6, 2) + "01"
                            RiempiTabella(myTBCC, myMatricola, myAnnoMeseGiorno)
                        End If
                    End While
                End If

                Dim iteratorVarRetributive As XPathNodeIterator
                Dim matricolaVarRetr As XPathNavigator

                If bContinue Then
                    ' Each source reloads fileValidato from disk into a new XPathDocument; no
                    ' navigator is shared between sections.
                    xpathDoc = New XPathDocument(fileValidato)
                    xpathNav = xpathDoc.CreateNavigator()
                    'cerco gli inquadramenti con periodi aperti nelle varRetr, cioè quelle per cui non ho le caratteristiche contributive  
                    xpathExpression = xpathNav.Compile("*//Azienda/PosContributiva/DenunciaIndividuale/DatiRetributivi/VarRetributive")
                    iteratorVarRetributive = xpathNav.Select(xpathExpression)
#Disable Warning BC42104 ' La variabile "iteratorVarRetributive" viene utilizzata prima dell'assegnazione di un valore. Nei risultati potrebbe verificarsi un'eccezione di runtime.
                    If Not IsNothing(iteratorVarRetributive) Then
#Enable Warning BC42104 ' La variabile "iteratorVarRetributive" viene utilizzata prima dell'assegnazione di un valore. Nei risultati potrebbe verificarsi un'eccezione di runtime.
                        If (iteratorVarRetributive.Count > 0) Then
                            bContinue = True
                        End If
                    End If
                End If

                If bContinue Then
                    While iteratorVarRetributive.MoveNext()
                        myYearMonth = iteratorVarRetributive.Current.SelectSingleNode("AnnoMeseVarRetr").ToString()
                        matricolaVarRetr = iteratorVarRetributive.Current.SelectSingleNode("InquadramentoLav/Matricola")
                        If Not matricolaVarRetr Is Nothing Then
                            myMatricola = matricolaVarRetr.ToString()
                            If myMatricola <> "" And myYearMonth <> "" Then
                                myAnnoMeseGiorno = Mid(myYearMonth, 1, 4) + Mid(myYearMonth, 6, 2) + "01"
                                RiempiTabella(myTBCC, myMatricola, myAnnoMeseGiorno)
                            End If
                        End If
                    End While
                End If

                Dim iteratorCigPregresse As XPathNodeIterator
                Dim matricolaCigPregresse As XPathNavigator

                If bContinue Then
                    xpathDoc = New XPathDocument(fileValidato)
                    xpathNav = xpathDoc.CreateNavigator()
                    'cerco gli inquadramenti con periodi aperti nelle cigPregresse, cioè quelle per cui non ho le caratteristiche contributive  
                    xpathExpression = xpathNav.Compile("*//Azienda/PosContributiva/DenunciaIndividuale/CIGPregressa")
                    iteratorCigPregresse = xpathNav.Select(xpathExpression)
#Disable Warning BC42104 ' La variabile "iteratorCigPregresse" viene utilizzata prima dell'assegnazione di un valore. Nei risultati potrebbe verificarsi un'eccezione di runtime.
                    If Not IsNothing(iteratorCigPregresse) Then
#Enable Warning BC42104 ' La variabile "iteratorCigPregresse" viene utilizzata prima dell'assegnazione di un valore. Nei risultati potrebbe verificarsi un'eccezione di runtime.
                        If (iteratorCigPregresse.Count > 0) Then
                            bContinue = True
                        End If
                    End If
                End If

                If bContinue Then

                    While iteratorCigPregresse.MoveNext()
                        myYearMonth = iteratorCigPregresse.Current.SelectSingleNode("AnnoMeseCIG").ToString()
                        matricolaCigPregresse = iteratorCigPregresse.Current.SelectSingleNode("InquadramentoLavCIG/Matricola")
                        If Not matricolaCigPregresse Is Nothing Then
                            myMatricola = matricolaCigPregresse.ToString()
                            If myMatricola <> "" And myYearMonth <> "" Then
                                myAnnoMeseGiorno = Mid(myYearMonth, 1, 4) + Mid(myYearMonth, 6, 2) + "01"
                                RiempiTabella(myTBCC, myMatricola, myAnnoMeseGiorno)
                            End If
                        End If
                    End While
                End If

                Dim iteratorMesePrecedente As XPathNodeIterator
                Dim matricolaMesePrecedente As XPathNavigator

                If bContinue Then
                    xpathDoc = New XPathDocument(fileValidato)
                    xpathNav = xpathDoc.CreateNavigator()
                    'cerco gli inquadramenti con periodi aperti nei MesePrecedente, cioè quelli per cui non ho le caratteristiche contributive  
                    xpathExpression = xpathNav.Compile("*//Azienda/PosContributiva/DenunciaIndividuale/MesePrecedente")
                    iteratorMesePrecedente = xpathNav.Select(xpathExpression)
#Disable Warning BC42104 ' La variabile "iteratorMesePrecedente" viene utilizzata prima dell'assegnazione di un valore. Nei risultati potrebbe verificarsi un'eccezione di runtime.
                    If Not IsNothing(iteratorMesePrecedente) Then
#Enable Warning BC42104 ' La variabile "iteratorMesePrecedente" viene utilizzata prima dell'assegnazione di un valore. Nei risultati potrebbe verificarsi un'eccezione di runtime.
                        If (iteratorMesePrecedente.Count > 0) Then
                            bContinue = True
                        End If
                    End If
                End If

                If bContinue Then
                    While iteratorMesePrecedente.MoveNext()
                        ' The period is read from the element's first attribute.
                        ' MoveToFirstAttribute moves the iterator's current navigator onto that
                        ' attribute, and MoveToParent brings it back to the MesePrecedente
                        ' element, so the relative path InquadramentoLavMP/Matricola resolves from
                        ' the element.
                        iteratorMesePrecedente.Current.MoveToFirstAttribute()
                        myYearMonth = iteratorMesePrecedente.Current.ToString()
                        iteratorMesePrecedente.Current.MoveToParent()
                        matricolaMesePrecedente = iteratorMesePrecedente.Current.SelectSingleNode("InquadramentoLavMP/Matricola")
                        If Not matricolaMesePrecedente Is Nothing Then
                            myMatricola = matricolaMesePrecedente.ToString()
                            If myMatricola <> "" And myYearMonth <> "" Then
                                myAnnoMeseGiorno = Mid(myYearMonth, 1, 4) + Mid(myYearMonth, 6, 2) + "01"
                                RiempiTabella(myTBCC, myMatricola, myAnnoMeseGiorno)
                            End If
                        End If
                    End While
                End If

                'Inizio ciclo di chiamate al web service
                If bContinue Then
                    If Not myTBCC Is Nothing Then
                        If myTBCC.Rows.Count > 0 Then
                            bContinue = True
                        End If
                    End If
                End If

                If bContinue Then
                    ' From here on bContinue means "response file written". It is reset to False
                    ' and set again only by the File.Exists check after WriteXml, so an empty
                    ' request table returns False.
                    bContinue = False
                    If myTBCC.Rows.Count > 0 Then
                        Log(LOG_LEVEL.INFO, String.Format("{0} CC da richiedere", myTBCC.Rows.Count))

                        Dim request As WS_CC.GetCaratteristicheContributiveRequest
                        Dim dataArr() As WS_CC.CaratteristicheContributiveData
                        Dim data As WS_CC.CaratteristicheContributiveData
                        Dim response As WS_CC.GetCaratteristicheContributiveResponse = Nothing
                        Dim i As Integer
                        Dim isDirty As Boolean
                        Dim totalRetry As Integer

                        ' isDirty starts True and is cleared only on the exception path. The check
                        ' after the Try uses it to tell whether the SQL fallback has already run.
                        request = New WS_CC.GetCaratteristicheContributiveRequest()
                        '' Inizializza la variabile che gestirà in output la tabella con le CC recuperate (isDirty = True significa che qualcosa è andato storto
                        '' e bisogna fare i dovuti tentativi)
                        isDirty = True
                        '' Imposta il numero di entry dell'array di input pari al numero di righe della tabella che contiene l'elenco delle matricole da richiedere,
                        '' forzando la provenienza della informazioni da DB2
                        ReDim dataArr(myTBCC.Rows.Count - 1)
                        ' One request entry per table row, in row order. AnnoMeseGiorno is stored
                        ' as text in the table and parsed back to Integer for the service; this
                        ' first round asks for Source DB2.
                        For i = 0 To myTBCC.Rows.Count - 1
                            data = New WS_CC.CaratteristicheContributiveData
                            data.Matricola = myTBCC.Rows(i)("Matricola")
                            data.AnnoMeseGiorno = Integer.Parse(myTBCC.Rows(i)("AnnoMeseGiorno"))
                            data.Source = WS_CC.Source.DB2
                            dataArr(i) = data
                        Next
                        request.caratteristicheContributiveDataList = dataArr

                        '' Effettua la chiamata INIZIALE al Web Service
                        totalRetry = 0
                        Try
                            Log(LOG_LEVEL.INFO, String.Format("Chiamata a CallCCService (DB2)"))
                            '' Effettua la chiamata al web service
                            response = CallCCService(request, totalRetry)

                            If response Is Nothing Then
                                Log(LOG_LEVEL.ERROR, String.Format("CallCCService ha tornato dati nulli dopo {0} tentativi", totalRetry))
                                _ccErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & (New StackFrame).GetMethod().Name & " -- La chiamata al metodo WS_CC.GetCaratteristicheContributiveList ha tornato dati nulli (dopo " & totalRetry.ToString() & " tentativi).")
                            End If
                        Catch ex As Exception
                            '' Se accade un errore, cioè se la chiamata al server DB2 non va bene,
                            '' allora passa ad interrogare il server MSSQL. Inizializzazione
                            Log(LOG_LEVEL.ERROR, ex)
                            _ccErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & (New StackFrame).GetMethod().Name & " -- " & ex.Message & " (dopo " & totalRetry.ToString() & " tentativi)")
                            Err.Clear()
                            '' Reimposta l'array di input per forzare questa volta la provenienza delle informazioni dal SQL
                            For i = 0 To myTBCC.Rows.Count - 1
                                data = New WS_CC.CaratteristicheContributiveData
                                data.Matricola = myTBCC.Rows(i)("Matricola")
                                data.AnnoMeseGiorno = Integer.Parse(myTBCC.Rows(i)("AnnoMeseGiorno"))
                                data.Source = WS_CC.Source.SQL
                                dataArr(i) = data
                            Next
                            request.caratteristicheContributiveDataList = dataArr

                            Log(LOG_LEVEL.INFO, String.Format("Chiamata a CallCCService (SQL Server)"))
                            response = CallCCService(request, totalRetry)

                            If response Is Nothing Then
                                Log(LOG_LEVEL.ERROR, String.Format("CallCCService ha tornato dati nulli dopo {0} tentativi", totalRetry))
                                _ccErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & (New StackFrame).GetMethod().Name & " -- La chiamata al metodo WS_CC.GetCaratteristicheContributiveList ha tornato dati nulli (dopo " & totalRetry.ToString() & " tentativi).")
                            Else
                                '' In ogni caso il servizio ha risposto stavolta, quindi svuota la lista di tutti i messaggi di errore accumulati in tutto il ciclo di prove falliti.
                                _ccErrMsg.Clear()
                            End If
                            isDirty = False
                        End Try
                        ' Reached without an exception when DB2 answered Nothing: the same pairs
                        ' are requested again with Source SQL. A SQL answer clears _ccErrMsg,
                        ' discarding the DB2 messages. A second Nothing adds one more message,
                        ' which later makes the method throw.
                        If isDirty And response Is Nothing Then
                            '' Reimposta l'array di input per forzare questa volta la provenienza delle informazioni dal SQL
                            For i = 0 To myTBCC.Rows.Count - 1
                                data = New WS_CC.CaratteristicheContributiveData
                                data.Matricola = myTBCC.Rows(i)("Matricola")
                                data.AnnoMeseGiorno = Integer.Parse(myTBCC.Rows(i)("AnnoMeseGiorno"))
                                data.Source = WS_CC.Source.SQL
                                dataArr(i) = data
                            Next
                            request.caratteristicheContributiveDataList = dataArr

                            Log(LOG_LEVEL.INFO, String.Format("Chiamata a CallCCService (SQL Server)"))
                            response = CallCCService(request, totalRetry)

                            If response Is Nothing Then
                                Log(LOG_LEVEL.ERROR, String.Format("CallCCService ha tornato dati nulli dopo {0} tentativi", totalRetry))
                                _ccErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & (New StackFrame).GetMethod().Name & " -- La chiamata al metodo WS_CC.GetCaratteristicheContributiveList ha tornato dati nulli (dopo " & totalRetry.ToString() & " tentativi).")
                            Else
                                '' In ogni caso il servizio ha risposto stavolta, quindi svuota la lista di tutti i messaggi di errore accumulati in tutto il ciclo di prove falliti.
                                _ccErrMsg.Clear()
                            End If
                        End If

                        'carico i dati in xml letti dal servizio

                        If Not response Is Nothing Then
                            ' Three no-data cases are only logged here: a null response, a null
                            ' list and an empty list. bContinue stays False, so the method returns
                            ' False, or throws below if _ccErrMsg holds messages.
                            If Not (response.carContrUniEmensList Is Nothing) Then
                                If response.carContrUniEmensList.Count() > 0 Then
                                    Log(LOG_LEVEL.INFO, String.Format("{0} CC ritornate", response.carContrUniEmensList.Count))

                                    Dim dtRisposta As DataTable
                                    Dim drRisposta As DataRow
                                    With response
                                        'carico i dati in un datatable
                                        dtRisposta = New DataTable
                                        Dim dcRisposta As DataColumn
                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "Matricola"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "AnnoMese"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "CSC"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "StringaCA"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "ISTAT"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "SedeZonale"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "SedeCompetente"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "TipoAccentramento"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "Decorrenza"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "TipoCessazione"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "DataCessazione"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "RaccUL"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "CodiceFiscaleAzienda"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        dcRisposta = New DataColumn
                                        dcRisposta.ColumnName = "DataRichiesta"
                                        dtRisposta.Columns.Add(dcRisposta)

                                        ''carico i dati nella tabella dati
                                        For i = 0 To response.carContrUniEmensList.Count - 1
                                            drRisposta = dtRisposta.NewRow
                                            drRisposta("Matricola") = response.carContrUniEmensList(i).Matricola
                                            drRisposta("AnnoMese") = response.carContrUniEmensList(i).AnnoMese
                                            drRisposta("CSC") = response.carContrUniEmensList(i).CSC
                                            ' StringaCA is stored only after UpdateCA has reduced
                                            ' it to its comma-separated valid pairs.
                                            drRisposta("StringaCA") = UpdateCA(response.carContrUniEmensList(i).StringaCA)
                                            drRisposta("ISTAT") = response.carContrUniEmensList(i).ISTAT
                                            drRisposta("SedeZonale") = response.carContrUniEmensList(i).SedeZonale
                                            drRisposta("SedeCompetente") = response.carContrUniEmensList(i).SedeCompetente
                                            drRisposta("TipoAccentramento") = response.carContrUniEmensList(i).TipoAccentramento
                                            ' For a DateTime, Nothing is the default value
                                            ' (DateTime.MinValue). An unset date from the service
                                            ' is written as an empty string rather than a
                                            ' formatted minimum date; set dates are written as
                                            ' dd/MM/yyyy.
                                            If response.carContrUniEmensList(i).Decorrenza <> Nothing Then
                                                drRisposta("Decorrenza") = response.carContrUniEmensList(i).Decorrenza.ToString("dd/MM/yyyy")
                                            Else
                                                drRisposta("Decorrenza") = String.Empty
                                            End If
                                            drRisposta("TipoCessazione") = response.carContrUniEmensList(i).TipoCessazione
                                            drRisposta("DataCessazione") = response.carContrUniEmensList(i).DataCessazione
                                            drRisposta("RaccUL") = response.carContrUniEmensList(i).RaccUL

                                            drRisposta("CodiceFiscaleAzienda") = response.carContrUniEmensList(i).CodiceFiscaleAzienda

                                            ' Same rule as Decorrenza: an unset DataRichiesta
                                            ' becomes an empty string.
                                            If response.carContrUniEmensList(i).DataRichiesta <> Nothing Then
                                                drRisposta("DataRichiesta") = response.carContrUniEmensList(i).DataRichiesta.ToString("dd/MM/yyyy")
                                            Else
                                                drRisposta("DataRichiesta") = String.Empty
                                            End If

                                            Log(LOG_LEVEL.INFO, String.Format("CC #{0}", i + 1))
                                            Log(LOG_LEVEL.INFO, String.Format("  Matricola={0}", drRisposta("Matricola")))
                                            Log(LOG_LEVEL.INFO, String.Format("  AnnoMese={0}", drRisposta("AnnoMese")))
                                            Log(LOG_LEVEL.INFO, String.Format("  CSC={0}", drRisposta("CSC")))
                                            Log(LOG_LEVEL.INFO, String.Format("  StringaCA={0}", drRisposta("StringaCA")))
                                            Log(LOG_LEVEL.INFO, String.Format("  ISTAT={0}", drRisposta("ISTAT")))
                                            Log(LOG_LEVEL.INFO, String.Format("  SedeZonale={0}", drRisposta("SedeZonale")))
                                            Log(LOG_LEVEL.INFO, String.Format("  SedeCompetente={0}", drRisposta("SedeCompetente")))
                                            Log(LOG_LEVEL.INFO, String.Format("  TipoAccentramento={0}", drRisposta("TipoAccentramento")))
                                            Log(LOG_LEVEL.INFO, String.Format("  Decorrenza={0}", drRisposta("Decorrenza")))
                                            Log(LOG_LEVEL.INFO, String.Format("  TipoCessazione={0}", drRisposta("TipoCessazione")))
                                            Log(LOG_LEVEL.INFO, String.Format("  DataCessazione={0}", drRisposta("DataCessazione")))
                                            Log(LOG_LEVEL.INFO, String.Format("  RaccUL={0}", drRisposta("RaccUL")))
                                            Log(LOG_LEVEL.INFO, String.Format("  CodiceFiscaleAzienda={0}", drRisposta("CodiceFiscaleAzienda")))
                                            Log(LOG_LEVEL.INFO, String.Format("  DataRichiesta={0}", drRisposta("DataRichiesta")))

                                            dtRisposta.Rows.Add(drRisposta)
                                        Next i

                                        ' DataTable.WriteXml needs a table name; it also becomes
                                        ' the element name of each row, matching the
                                        ' PosContributiva name used by GetDataSetErrori.
                                        dtRisposta.TableName = "PosContributiva"
                                        dtRisposta.WriteXml(serviceResponsePath)

                                        ' The method's result depends only on the response file
                                        ' existing after the write.
                                        bContinue = System.IO.File.Exists(serviceResponsePath)
                                        Log(LOG_LEVEL.INFO, String.Format("Dataset con i risultati scritto sul file {0}", serviceResponsePath))
                                    End With
                                Else
                                    Log(LOG_LEVEL.ERROR, String.Format("Il web service ha risposto correttamente, ma nessuna CC è stata trovata a fronte dei dati forniti"))
                                End If
                            Else
                                Log(LOG_LEVEL.ERROR, String.Format("Il web service ha tornato una response, ma la relativa struttura CC è nulla"))
                            End If
                        Else
                            Log(LOG_LEVEL.ERROR, String.Format("Il web service ha tornato una response nulla"))
                        End If


                        ' Any message left in _ccErrMsg at this point, even when a response file
                        ' was already written, produces the CC log and then an exception. The
                        ' outer Catch turns that exception into a False result and a call to
                        ' Handler.Raise.
                        If _ccErrMsg.Count > 0 Then
                            Dim myErr As String = "Si è verificato un problema nel recupero delle Caratteristiche Contributive. L'elaborazione non può continuare. Si prega di ripetere l'operazione."

                            'Log degli errori avvenuti durante l'elaborazione delle CC
                            Try
                                Dim xtw As XmlTextWriter
                                ' XmlTextWriter creates or truncates File_CCLOGPath. The log holds
                                ' one ErrorDescription with the user-facing text and one
                                ' TechnicalErrorDescription for each collected message, in the
                                ' order they were added.
                                xtw = New XmlTextWriter(xi.Ambiente.File_CCLOGPath, System.Text.Encoding.UTF8)
                                xtw.WriteStartDocument()
                                xtw.WriteStartElement("CCLog")
                                xtw.WriteAttributeString("CCSource", (New StackFrame).GetMethod().Name)
                                xtw.WriteElementString("ErrorDescription", myErr)
                                For Each errItemText As String In _ccErrMsg
                                    xtw.WriteElementString("TechnicalErrorDescription", errItemText)
                                Next
                                xtw.WriteEndElement()

                                xtw.WriteEndDocument()
                                xtw.Flush()
                                xtw.Close()
                            Catch ex As Exception
                                ' A failure while writing the log is only logged, so the exception
                                ' below is still thrown.
                                Log(LOG_LEVEL.ERROR, ex)
                            End Try
                            Throw New Exception(myErr)
                        End If
                    End If
                End If
            Catch ex As Exception
                Log(LOG_LEVEL.ERROR, ex)
                bContinue = False
                Handler.Raise(True, Err.Number, METHOD_NAME & "-->" & Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
            Finally
            End Try
            Log(LOG_LEVEL.INFO, String.Format("Fine metodo (bContinua={0})", bContinue))
            Return bContinue

        End Function

        ''' <summary>
        ''' Calls GetCaratteristicheContributiveList up to three times on the configured endpoint, 3
        ''' seconds apart, and returns the first non-Nothing response, or Nothing. A
        ''' ProtocolException on the third attempt starts up to three more attempts with the default
        ''' web proxy replaced by an empty WebProxy. For example, three ProtocolExceptions followed
        ''' by a success on the second alternative attempt end with outcRetry 2.
        ''' </summary>
        Private Function CallCCService(request As WS_CC.GetCaratteristicheContributiveRequest, ByRef outcRetry As Integer) As WS_CC.GetCaratteristicheContributiveResponse
            Dim myRC As ResponseCert
            Dim retVal As WS_CC.GetCaratteristicheContributiveResponse = Nothing       ' cioè l'ultima risposta buona ricevuta dal servizio
            Dim retryFromMain As Integer
            Dim retryFromAlternative As Integer
            Dim continua As Boolean
            Dim maxRetries As Integer

            Log(LOG_LEVEL.INFO, String.Format("Inizio metodo"))
            myRC = New ResponseCert
            outcRetry = 0       ' imposta a 0 il numero totale di tentativi: è un parametro di output
            maxRetries = 3
            retryFromMain = 0
            retryFromAlternative = 0
            continua = True
            Do While (continua) And (retryFromMain < maxRetries)
                Try
                    retryFromMain += 1
                    ' ServerCertificateValidationCallback is a static property, so this assignment
                    ' applies process-wide, not only to this client; it is set again on every
                    ' attempt.
                    ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate

                    ' The endpoint configuration name comes from the BindingWCF app setting. Using
                    ' disposes the client after each attempt, and the client certificate is
                    ' fetched again from myRC.Response() each time.
                    Using client As New WS_CC.CaratteristicheContributiveClient(System.Configuration.ConfigurationManager.AppSettings.Get("BindingWCF"))
                        client.ClientCredentials.ClientCertificate.Certificate = myRC.Response()

                        Log(LOG_LEVEL.INFO, String.Format("Chiamata #{0} a GetCaratteristicheContributiveList", retryFromMain))
                        retVal = client.GetCaratteristicheContributiveList(request)
                        Log(LOG_LEVEL.INFO, String.Format("Chiamata a GetCaratteristicheContributiveList effettuata"))
                    End Using

                    ' And binds tighter than Or, so this reads: stop on any response, or on
                    ' Nothing at the last attempt.
                    If Not (retVal Is Nothing) Or retVal Is Nothing And retryFromMain = maxRetries Then
                        continua = False
                    End If
                Catch eps As ProtocolException
                    'https://stackoverflow.com/questions/5749455/wcf-client-calling-remote-method-via-ssl-failed-could-not-create-ssl-tls-chann
                    Log(LOG_LEVEL.ERROR, eps)

                    ' Ultima chiamata prima di fallire con il proxy predefinito
                    If retryFromMain = maxRetries Then
                        retryFromAlternative = 0
                        Dim continueAlternative As Boolean
                        continueAlternative = True
                        Do While (continueAlternative) And (retryFromAlternative < maxRetries)
                            retryFromAlternative += 1

                            Using client As New WS_CC.CaratteristicheContributiveClient(System.Configuration.ConfigurationManager.AppSettings.Get("BindingWCF"))
                                ' Conserva il proxy predefinito in modo da ripristinarlo al termine dell'operazione
                                Dim defaultProxy As IWebProxy

                                ' DefaultWebProxy is static, so while it is swapped the empty
                                ' proxy also applies to other web requests in the process.
                                defaultProxy = WebRequest.DefaultWebProxy
                                Try
                                    ' Prova a bypassare il proxy di default
                                    Log(LOG_LEVEL.INFO, String.Format("Impostazione proxy di default"))
                                    System.Net.WebRequest.DefaultWebProxy = New WebProxy()

                                    client.ClientCredentials.ClientCertificate.Certificate = myRC.Response()

                                    Log(LOG_LEVEL.INFO, String.Format("Chiamata #{0} a GetCaratteristicheContributiveList", retryFromAlternative))
                                    ' An exception thrown here is not caught by the Catch ex
                                    ' clause below, because sibling Catch clauses do not cover
                                    ' code inside another Catch block. After the Finally restores
                                    ' the proxy, it leaves CallCCService for the caller to handle.
                                    retVal = client.GetCaratteristicheContributiveList(request)
                                    Log(LOG_LEVEL.INFO, String.Format("Chiamata a GetCaratteristicheContributiveList effettuata"))

                                    If Not (retVal Is Nothing) Or (retVal Is Nothing And retryFromAlternative = maxRetries) Then
                                        continueAlternative = False
                                    End If
                                Finally
                                    ' The previous proxy is put back after every alternative
                                    ' attempt, whether it succeeds or throws.
                                    ' Ripristina il proxy predefinito
                                    Log(LOG_LEVEL.INFO, String.Format("Ripristino proxy precedente"))
                                    System.Net.WebRequest.DefaultWebProxy = defaultProxy
                                End Try
                            End Using
                            ' Waits 3 seconds only when another alternative attempt will follow.
                            If (continueAlternative) And (retryFromAlternative < maxRetries) Then
                                Thread.Sleep(3000)
                            End If
                        Loop
                    End If
                Catch ex As Exception
                    Log(LOG_LEVEL.ERROR, ex)
                    ' Only the last main attempt's error is recorded for the CC log; errors on
                    ' earlier attempts are only logged.
                    If retryFromMain = maxRetries Then
                        _ccErrMsg.Add(DateTime.Now.ToString("yyyyMMdd-HHmmss.fff") & "/" & (New StackFrame).GetMethod().Name & " -- " & ex.Message)
                    End If
                End Try
                ' No wait after a response or after the final main attempt.
                If (continua) And (retryFromMain < maxRetries) Then
                    Log(LOG_LEVEL.INFO, String.Format("Attesa di 3 secondi prima del prossimo tentativo"))
                    Thread.Sleep(3000)
                End If
            Loop
            ' Ritorna il numero di tentativi effettuati
            outcRetry = IIf(retryFromAlternative > 0, retryFromAlternative, retryFromMain)
            Log(LOG_LEVEL.INFO, String.Format("Fine metodo (outcRetry={0})", outcRetry))
            Return retVal
        End Function

        ''' <summary>
        ''' Registered as the server certificate callback in CallCCService. The server certificate
        ''' is accepted only when the SSL checks reported no policy errors at all.
        ''' </summary>
        Private Function ValidateServerCertificate(ByVal sender As Object,
                                         ByVal certificate As X509Certificate,
                                         ByVal chain As X509Chain,
                                         ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
            'aggiunta per la validazione della chiamata SSL verso il servizio 
            Return sslPolicyErrors = SslPolicyErrors.None
        End Function

        ''' <summary>
        ''' Adds one request row. A pair already in the table violates the composite primary key
        ''' from ImpostaTabella; the exception is caught, logged as an avoided duplicate and
        ''' reported as False. Any other failure here, such as a Nothing table, is logged with the
        ''' same duplicate message. The Integer period goes into a String column as its decimal
        ''' text, so 12345601 is stored as '12345601'.
        ''' </summary>
        Private Function RiempiTabella(ByRef tab As DataTable, ByVal matricola As String, ByVal annoMeseGiorno As Integer) As Boolean
            Dim bEsito As Boolean

            Log(LOG_LEVEL.INFO, String.Format("Inizio metodo (matricola={0}, annoMeseGiorno={1})", matricola, annoMeseGiorno))

            Try
                Dim myNewRow As DataRow
                myNewRow = tab.NewRow
                myNewRow.Item("Matricola") = matricola
                myNewRow.Item("AnnoMeseGiorno") = annoMeseGiorno
                tab.Rows.Add(myNewRow)
                bEsito = True
            Catch ex As Exception
                Log(LOG_LEVEL.WARNING, String.Format("Si è evitata una richiesta duplicata al servizio delle Caratteristiche Contributive per matricola {0} e periodo {1}", matricola, annoMeseGiorno))
            End Try

            Log(LOG_LEVEL.INFO, String.Format("Fine metodo (bEsito={0})", bEsito))
            Return bEsito
        End Function

    End Class
End Namespace
