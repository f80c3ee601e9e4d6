Imports System.IO
Imports C1.C1Zip
Imports Cytenor.Application.eSFA.Data
Imports System.Text
Namespace Util
    ''' <summary>
    ''' Base class for the senders. Every query helper runs through Manager, so Manager must be set
    ''' before any of them is called.
    ''' </summary>
    Public MustInherit Class Common
        Public TempPath As String
        Protected ReadOnly FileInfo As IO.FileInfo
        Protected Manager As DBManager

        Public Enum DataType
            [String] = 1
            [Integer] = 2
            [Decimal] = 3
            DateTime = 4
        End Enum
#Region "Funciones Comunes Utilizada por todas las clases"
        ''' <summary>
        ''' Constructor Espacial para propiedades que llaman los metodos comunues a todas las clases
        ''' nacidas de esta clase 
        ''' </summary>
        ''' <param name="fileInfo">El archivo que se está enviando al Host</param>
        ''' <param name="manager"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal fileInfo As FileInfo, ByVal manager As DBManager)
            Me.Manager = manager
            Me.FileInfo = fileInfo
        End Sub
#End Region

        ''' <summary>
        ''' FileInfo stays Nothing with this constructor. Instances built this way must not call
        ''' SaveTempFile, because the zip name comes from FileInfo.Name.
        ''' </summary>
        Protected Sub New(ByVal manager As DBManager)
            Me.Manager = manager
        End Sub


        ''' <summary>
        ''' Esta función se deshace de todos los valores DBNull, y los reemplaza por una cadena vacia.
        ''' Esta función es útil para hacerse cargo de los elementos que aveces llegan nulos, y que
        ''' al momento de compararlos luego de almacenarse en otra variable, colocar algo para comparar
        ''' (Dim SomeVar as string = struct.somevar)
        ''' </summary>
        ''' <param name="value">Objeto al cual se le comprobará el valor</param>
        ''' <returns>Devuelve una cadena vacia si el valor era DBNull</returns>
        ''' <remarks></remarks>
        Public Function CheckDbNull(ByVal value As Object, Optional strReplaceFor As String = "") As Object
            ' DBNull and the empty string both become strReplaceFor. Any other value is returned
            ' unchanged.
            Return If(IsDBNull(value) OrElse value = String.Empty, strReplaceFor, value)
        End Function


        ''' <summary>
        ''' Only one level is unwrapped. A deeper inner exception's message is not used.
        ''' </summary>
        Protected Function DarError(ByVal ex As Exception) As String
            Return If(ex.InnerException Is Nothing, _
                           ex.Message, _
                           ex.InnerException.Message)
        End Function

        ''' <summary>
        ''' Each value is the character code of its letter, for example Numeric = Asc("N") = 78. A
        ''' one-letter format code therefore converts straight to this enum.
        ''' </summary>
        Public Enum Format
            [Date] = Asc("F")
            Time = Asc("H")
            Numeric = Asc("N")
            [String] = Asc("S")
            ByteArray = Asc("e")
        End Enum

        ''' <summary>
        ''' Any date in year 1, such as an unset Date, becomes Now. A value CDate cannot convert is
        ''' parsed with the invariant pattern "MM/dd/yyyy HH:mm". Text matching neither throws from
        ''' ParseExact.
        ''' </summary>
        Private Function ObtenerFecha(ByVal fecha As Object) As Date
            Try
                If CDate(fecha).Year = 1 Then
                    fecha = Now
                End If
            Catch ex As Exception
                fecha = DateTime.ParseExact(fecha.ToString(), "MM/dd/yyyy HH:mm", System.Globalization.CultureInfo.InvariantCulture)
            End Try

            Return CDate(fecha)
        End Function

        ''' <summary>
        ''' Esta función se revisa el tipo de argumento que se le está enviando, y lo manda a una
        ''' función Mayor que le da el formato adecuado.
        ''' </summary>
        ''' <param name="dato">El valor que se desea formatear</param>
        ''' <param name="formato">El tipo de formato que se le solicita</param>
        ''' <param name="reemplazo">Por que queremos remplazar si el valor es invalido (DbNull o Nothing)</param>
        ''' <returns>Una cadena con el formato adecuado</returns>
        ''' <remarks></remarks>
        Public Function FormatD(ByVal dato As Object, _
                                ByVal formato As Format, _
                                Optional ByVal reemplazo As String = "NULL") As String
            ' Nothing and DBNull give reemplazo. Its default is the literal NULL, so the result
            ' can go straight into SQL text.
            If dato Is Nothing OrElse dato Is System.DBNull.Value Then
                Return reemplazo
            End If

            Select Case formato
                Case Format.Date
                    dato = ObtenerFecha(dato)
                    Return Manager.Formatter.FormatDate(dato)
                Case Format.Time
                    Return Manager.Formatter.FormatTime(dato)
                Case Format.Numeric
                    Return Manager.Formatter.FormatNumeric(dato)
                Case Format.String
                    Return Manager.Formatter.FormatString(dato)
                Case Format.ByteArray
                    Return Manager.Formatter.FormatByteArray(dato)
            End Select

            ' Reached only for a formato outside the five enum members.
            Return ""
        End Function

        ''' <summary>
        ''' Esta funcion decide si se ejecuta o no el comando sql enviado, el comando se ejecuta
        ''' cuando se está haciendo la ejecucion real de la importación, osea que tiene la bandera en True
        '''  o cuando se esta validando documentos y el documento ya existe en la tabla destino
        ''' </summary>
        ''' <param name="esValidacion">Parametro boolean que determina si la operacion que llama a esta funcion es un validación o no</param>
        ''' <param name="detalle">DataRow que contiene la informacion a validar</param>
        ''' <param name="tabla">Tabla en la que se va a buscar si el documento fue enviado anteriormente</param>
        ''' <returns>TRUE o FALSE si se ejecuta o no el comando</returns>
        ''' <remarks></remarks>
        Protected Function SeEjecutaSql(ByVal esValidacion As Boolean, ByVal detalle As DataRow, ByVal tabla As String, ByVal idTransaccion As Integer) As Boolean
            If esValidacion Then
                Return Not Me.ExisteElDocumento(detalle, idTransaccion, tabla)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Funcion que guarda un DataSet como copia temporal en la carpeta de Temp.
        ''' Se usa para mover los archivos registrados en segundo plano
        ''' </summary>
        ''' <param name="ds">El DataSet que se va a guardar</param>
        ''' <returns>TRUE si se logra guardar el archivo, FALSE si algo sale mal</returns>
        ''' <remarks></remarks>
        Protected Function SaveTempFile(ByVal ds As DataSet) As Boolean
            Return ZipDs(ds, TempPath)
        End Function


        ''' <summary>
        ''' funcion que realiza un zip con password
        ''' </summary>
        ''' <param name="ds">dataset que se va a comprimir</param>
        ''' <param name="path">ruta donde se va a almacenar el archivo comprimido</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ZipDs(ByVal ds As DataSet, ByVal path As String) As Boolean
            ' The zip and its temporary .xml are named by appending FileInfo.Name to path, so path
            ' must end with a separator. The .xml keeps the schema and is deleted only after the
            ' archive is closed. Failures propagate, so True means every step finished.
            Dim _
                c1z As _
                    New C1ZipFile()
            c1z.Create(path & FileInfo.Name)
            c1z.Password = "ZIP_PASSWORD_PLACEHOLDER"
            ds.WriteXml(path & FileInfo.Name & ".xml", XmlWriteMode.WriteSchema)
            c1z.Entries.Add(path & FileInfo.Name & ".xml")
            c1z.Close()
            File.Delete(path & FileInfo.Name & ".xml")
            Return True
        End Function


        ''' <summary>
        ''' Remueve la tabla indicada dentro del dataset
        ''' </summary>
        ''' <param name="ds">DataSet a ser trabajado</param>
        ''' <param name="tableName">Nombre de la tabla a remover</param>
        ''' <remarks></remarks>
        Protected Sub RemoveDtFromDs(ByVal ds As DataSet, ByVal tableName As String)
            ' Tables.Remove throws for a name not in the collection, so the check comes first.
            If ds.Tables(tableName) IsNot Nothing Then
                ds.Tables.Remove(tableName)
            End If
        End Sub

        ''' <summary>
        ''' The message must match exactly. Reporting the same missing list again is caught as a
        ''' repeat, but any change in the list counts as a new incidence.
        ''' </summary>
        Private Function SeReportóEsteIncidente(ByVal tabla As String, ByVal resultado As String, ByVal descripcion As String, ByVal empresa As String, ByVal ruta As String, ByVal idTrasaccion As Integer) As Boolean
            With Manager.Query
                .Select("ROUTE_ID")
                .Where("SYSTEM_COMPANY_ID", Cytenor.Data.QueryBuilder.RelOps.Equals, empresa)
                .Where("ROUTE_ID", Cytenor.Data.QueryBuilder.RelOps.Equals, ruta)
                .Where("TABLE_ID", Cytenor.Data.QueryBuilder.RelOps.Equals, tabla)
                .Where("STATUS", Cytenor.Data.QueryBuilder.RelOps.Equals, resultado)
                .Where("MESSAGE", Cytenor.Data.QueryBuilder.RelOps.Equals, descripcion)
                .From("T_VALIDATE_DOCS_RESULT")
            End With
            Dim dt As DataTable = Manager.GetDatatable(idTrasaccion)
            Return dt.Rows.Count > 0
        End Function

        Private Sub GenerarInsertValidacionDeCorrelativos(ByVal tabla As String, ByVal resultado As String, ByVal descripcion As String, ByVal empresa As String, ByVal ruta As String, ByVal idTrasaccion As Integer)
            With Manager.Query
                .Insert("SYSTEM_COMPANY_ID", empresa)
                .Insert("ROUTE_ID", ruta)
                ' Each incidence row takes its key from the s_validate_docs_result sequence.
                .Insert("DOC_ENTRY", Manager.GetSequenceValue("s_validate_docs_result"))
                .Insert("TABLE_ID", tabla)
                .Insert("STATUS", resultado)
                .Insert("MESSAGE", descripcion)
                .Insert("INCIDENCE_DATE", DateTime.Now)
                .From("T_VALIDATE_DOCS_RESULT")
            End With

            Manager.ExecuteNonQuery(idTrasaccion)
        End Sub

        'Escapa las comillas simples de un valor que se coloca dentro de una cadena sql
        Private Shared Function SqlTexto(ByVal valor As String) As String
            Return valor.Replace("'", "''")
        End Function

        'Convierte un valor numerico que se coloca dentro de una cadena sql
        Private Shared Function SqlNumero(ByVal valor As Object) As String
            Return Decimal.Parse(valor.ToString().Trim(), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.CurrentCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Function

        'Monta la consulta para comprobar que el documento ya existe en una tabla
        Public Overridable Function ExisteElDocumento(ByVal detalle As DataRow, ByVal idTransaccion As Integer, ByVal table As String) As Boolean
            Dim sb As New StringBuilder
            Dim dt As DataTable

            sb.Append("select doc_entry ")
            sb.Append("from ")
            sb.Append(table)
            sb.Append(" where doc_num = ")
            sb.Append(SqlNumero(detalle("doc_num")))
            sb.Append(" and #TRIM#(system_company_id) = '")
            sb.Append(SqlTexto(detalle("system_company_id").ToString().Trim()))
            sb.Append("' ")
            sb.Append("and #TRIM#(serie_type) = '")
            sb.Append(SqlTexto(detalle("serie_type").ToString().Trim()))
            sb.Append("' ")
            sb.Append("and #TRIM#(series) = '")
            sb.Append(SqlTexto(detalle("series").ToString().Trim()))
            sb.Append("' ")

            dt = Manager.GetDatatable(sb.ToString(), True, "my_table", idTransaccion)

            Return dt.Rows.Count > 0
        End Function

        ''' <summary>
        ''' Matches on doc_num and series only, without company or serie type. The series column is
        ''' compared untrimmed.
        ''' </summary>
        Public Overridable Function ExisteFEL(ByVal detalle As DataRow, ByVal idTransaccion As Integer) As Boolean
            Dim sb As New StringBuilder
            Dim dt As DataTable

            sb.Append("select doc_entry ")
            sb.Append("from t_fel ")
            sb.Append(" where doc_num = ")
            sb.Append(SqlNumero(detalle("doc_num")))
            sb.Append(" and series = '")
            sb.Append(SqlTexto(detalle("series").ToString().Trim()))
            sb.Append("' ")

            dt = Manager.GetDatatable(sb.ToString(), True, "t_fel", idTransaccion)

            Return dt.Rows.Count > 0
        End Function

        ''' <summary>
        ''' The collection must hold at least one row, because company and series are read from
        ''' Item(0). The missing list is written only if that exact message is new, while the sent
        ''' list in regCheck is written on every call.
        ''' </summary>
        Protected Sub ComprobarTrasladoDeDocumentos(ByVal dataRowCollection As DataRowCollection, ByVal table As String, ByVal route As String, ByVal idTransaccion As Integer, ByVal regCheck As StringBuilder)
            ' Starts with one space so the trailing-comma cut below always has a character to
            ' remove. With nothing missing, " " becomes empty and no incidence is written. With 5
            ' and 7 missing, " 5,7," becomes " 5,7".
            Dim pendientes As New StringBuilder(" ")
            For Each detalle As DataRow In dataRowCollection
                If Not ExisteElDocumento(detalle, idTransaccion, table) Then
                    pendientes.Append(detalle("doc_num").ToString() & ",")
                End If
            Next
            pendientes.Length -= 1
            ' regCheck must hold at least one character, since setting a StringBuilder length to
            ' -1 throws.
            regCheck.Length -= 1
            Dim dr As DataRow = dataRowCollection.Item(0)

            If pendientes.Length > 0 Then
                Dim mensaje As String = "NO SE ENCONTRARON LOS DOCUMENTOS: " & pendientes.ToString() & " DE LA SERIE " + dr("SERIES").ToString()

                If Not SeReportóEsteIncidente(table, "-", mensaje, dr("SYSTEM_COMPANY_ID").ToString(), route, idTransaccion) Then
                    GenerarInsertValidacionDeCorrelativos(table, "-", mensaje, dr("SYSTEM_COMPANY_ID").ToString(), route, idTransaccion)
                End If
            End If

            If regCheck.Length > 0 Then
                GenerarInsertValidacionDeCorrelativos(table, "A", "SE ENVIARON LOS DOCUMENTOS: " & regCheck.ToString() & " DE LA SERIE " + dr("SERIES").ToString(), dr("SYSTEM_COMPANY_ID").ToString(), route, idTransaccion)
            End If

        End Sub

    End Class
End Namespace
