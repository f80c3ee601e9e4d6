' Shared helpers for the sender: null and DBNull replacement, loading and saving DataSets as XML,
' reading application settings with fallbacks, and error reporting. The shared RouteId,
' Condominium, Month and Year fields are process-wide state that RegistrarError reads when it
' builds the mail, so callers set them before reporting. RegistrarError writes the failure log
' first, so the event id it returns can be quoted in the mail.
Imports System.IO
Imports System.Text
Imports System.Data
Imports System.Xml
Imports cytenor.application
Namespace Util
    '''<summary>
    '''Esta clase ofrece soporte para las clases de wa_bo_sender.
    '''</summary>
    NotInheritable Public Class Helper

        ''' <summary>
        ''' Process-wide, shared by every caller; RegistrarError always prints RouteId and prints
        ''' the other three only when non-blank.
        ''' </summary>
        Public Shared RouteId As String
        Public Shared Condominium As String
        Public Shared Month As String
        Public Shared Year As String

        ''' <summary>
        ''' Returns the character code of the first character of value, or of replace when value is
        ''' DBNull; for example "AB" gives 65.
        ''' </summary>
        Public Shared Function AscDbNull(ByVal value As Object, ByVal replace As Object) As Object
            If IsDBNull(value) Then
                Return AscW(CChar(replace))
            Else
                Return AscW(CChar(value))
            End If
        End Function
        ''' <summary>
        ''' Same as AscDbNull but tests for Nothing, so a DBNull value goes to CChar(value) instead
        ''' of the replacement.
        ''' </summary>
        Public Shared Function AscNohting(ByVal value As Object, ByVal replace As Object) As Object
            If value Is Nothing Then
                Return AscW(CChar(replace))
            Else
                Return AscW(CChar(value))
            End If
        End Function
        ''' <summary>
        ''' Esta función verifica si el valor es un valor nulo, y si es así lo reemplaza
        ''' </summary>
        ''' <param name="value">El valor que se quiere inspeccionar</param>
        ''' <param name="replace">El valor que se desea remplazar</param>
        ''' <returns>El valor nuevo</returns>
        ''' <remarks></remarks>
        Public Shared Function ChkDbNull(ByVal value As Object, _
                                         Optional ByVal replace As Object = Nothing) As Object
            ' Only DBNull is replaced; Nothing passes through unchanged, which ChkNothing handles
            ' instead.
            If IsDBNull(value) Then
                Return replace
            Else
                Return value
            End If
        End Function
        Public Shared Function ChkNothing(ByVal value As Object, ByVal replace As Object) As Object
            ' Only Nothing is replaced; a DBNull value is returned as is.
            If value Is Nothing Then
                Return replace
            Else
                Return value
            End If
        End Function
        ''' <summary>
        ''' Esta función arma un mensaje con el origen, el código y la descripción del error
        ''' </summary>
        ''' <param name="source">La aplicación origen del error (Proyecto, Assembly)</param>
        ''' <param name="code">El codigo del error</param>
        ''' <param name="error">El error recibido</param>
        ''' <remarks></remarks>
        Public Shared Function GetGcustomError(ByVal source As String, ByVal code As String, ByVal [error] As String) As String
            ' Joins the three parts with hyphens, for example ("App", "42", "Timeout") gives
            ' "App-42-Timeout".
            Return source & "-" & code & "-" & [error]
        End Function


        ''' <summary>
        ''' Here we Load an XML file from Disk using and XmlTextReader
        ''' </summary>
        Public Shared Function LoadXml(ByVal fileName As String) As DataSet
            Dim XmlDs As New DataSet("New DataSet")
            Dim myXmlTextReader As XmlTextReader
            Try
                ' Using closes the file stream even when ReadXml throws.
                Using myFileStream As New FileStream(fileName, FileMode.Open)
                    myXmlTextReader = New XmlTextReader(myFileStream)
                    XmlDs.ReadXml(myXmlTextReader)
                    myXmlTextReader.Close()
                End Using

                Return XmlDs
            Catch ex As Exception
                ' Turns any open or read failure into a raised error that carries the caught
                ' message, so callers get an exception rather than an empty DataSet.
                Err.Raise(Err.Number, Err.Source, ex.Message)
                Return Nothing
            End Try
        End Function

        Public Shared Function MaximoProcesos() As Integer
            Try
                ' A non-numeric value makes CInt throw and gives 10; a missing key gives
                ' CInt(Nothing), which is 0, not 10.
                Return CInt(System.Configuration.ConfigurationManager.AppSettings("max_process"))
            Catch ex As Exception
                Return 10
            End Try
        End Function

        Public Shared Function PorCanal() As Boolean
            Try
                ' Only the exact text "Y" enables the option; "y", any other value or a missing
                ' key gives False. The next two readers follow the same rule.
                Return (System.Configuration.ConfigurationManager.AppSettings("PorCanal") = "Y")
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Function DespachoEsfa() As Boolean
            Try
                Return (System.Configuration.ConfigurationManager.AppSettings("DespachoEsfa") = "Y")
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Function ActualizarClientes() As Boolean
            Try
                Return (System.Configuration.ConfigurationManager.AppSettings("ActualizarClientes") = "Y")
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Function DatabaseEngine() As String
            Try
                ' Upper-cased so callers can compare without regard to case; a missing key makes
                ' ToUpper fail, and the catch returns an empty string.
                Return System.Configuration.ConfigurationManager.AppSettings("DatabaseEngine").ToUpper
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Shared Sub Save(ByVal ds As DataSet, ByVal xmlFilename As String)
            ' Any existing file is removed first, so the result holds only this DataSet.
            If File.Exists(xmlFilename) Then
                File.Delete(xmlFilename)
            End If
            Dim fs As New FileStream(xmlFilename, FileMode.Create)
            Dim xtw As New XmlTextWriter(fs, Encoding.Unicode)
            ' WriteSchema embeds the schema, so column types survive when LoadXml reads the file
            ' back; the text is UTF-16.
            ds.WriteXml(xtw, XmlWriteMode.WriteSchema)
            fs.Close()
        End Sub

        Public Shared Sub RegistrarError(ByVal mensaje As String, ByVal metodo As String, ByVal excepcion As Exception, ByRef man As Cytenor.Application.eSFA.Data.DBManager)
            Dim lastQuery As String
            Dim eventDate As DateTime
            Dim exceptionMessage As String
            Dim exceptionType As String
            Dim originApp As String
            Dim originMethod As String
            Dim nativeErrorCode As String
            Dim eventId As Long

            ' Copies the last query text recorded elsewhere, with Nothing stored as an empty
            ' string in the failure log.
            lastQuery = If(Cytenor.Helper.LastQuery Is Nothing, "", Cytenor.Helper.LastQuery)

            eventDate = DateTime.Now()

            ' The exception text comes first, then the caller's message, for example "Timeout -
            ' Envio fallido"; with no exception the text starts with " - ".
            exceptionMessage = If(excepcion Is Nothing, "", excepcion.Message) & " - " & mensaje
            exceptionType = If(excepcion Is Nothing, "", excepcion.GetType().ToString())

            originApp = My.Application.Info.AssemblyName
            originMethod = If(metodo Is Nothing, "", metodo)
            ' Only a Win32Exception carries a native error code; every other exception, or none,
            ' stores an empty string.
            nativeErrorCode = If(TypeOf excepcion Is ComponentModel.Win32Exception, CType(excepcion, ComponentModel.Win32Exception).NativeErrorCode, "")

            ' Stays 0 unless the failure log is enabled, and the mail then shows "Referencia: 0".
            eventId = 0


            ' The failure log runs before the mail so its event id can go into the message. The
            ' setting must be exactly "1", and unlike the readers above this read has no fallback
            ' for a missing key.
            If System.Configuration.ConfigurationManager.AppSettings("FailureLog").ToString() = "1" Then
                Dim failureLog As New Servicios.FailureLog(man)
                eventId = failureLog.SaveFailureLog(lastQuery, eventDate, exceptionMessage, exceptionType, originApp, originMethod, nativeErrorCode)
            End If


            If System.Configuration.ConfigurationManager.AppSettings("SendMail").ToString() = "1" Then
                Dim mailsvc As New Servicios.EmailSvc(man)
                Dim msg As New StringBuilder

                msg.Append("Error en: " & originApp)
                msg.Append(Environment.NewLine())
                msg.Append(DateTime.Now.ToLongDateString())
                msg.Append(Environment.NewLine())
                msg.Append("Ruta: " & RouteId)
                msg.Append(Environment.NewLine())
                ' Optional lines are added only for non-blank values, so a route without a
                ' condominium or period gives a shorter mail.
                If Condominium IsNot Nothing AndAlso Not Condominium.Trim.Equals("") Then
                    msg.Append("Condominio: " & Condominium & Environment.NewLine)
                End If
                If Month IsNot Nothing AndAlso Not Month.Trim.Equals("") Then
                    msg.Append("Mes: " & Month & Environment.NewLine)
                End If
                If Year IsNot Nothing AndAlso Not Year.Trim.Equals("") Then
                    msg.Append("Año: " & Year & Environment.NewLine)
                End If
                msg.Append("Suceso: Error")
                msg.Append(Environment.NewLine())
                msg.Append("Error: " & exceptionMessage)
                msg.Append(Environment.NewLine())
                msg.Append("Referencia: " & eventId)
                msg.Append(Environment.NewLine())

                ' The body is plain text with one field per line.
                mailsvc.sendMail(msg.ToString)

            End If


        End Sub

    End Class
End Namespace
