Imports System.IO
Imports System.Globalization
Imports Expand.Data.Objects

Namespace Data.Importer

    ''' <summary>
    ''' What the import did with one line of a Telstra commission invoice.
    ''' </summary>
    Public Class ImportLogTelstraInvoice
        Public Property FileName As String
        Public Property Amount As Decimal
        Public Property Description As String
        Public Property Message As String
    End Class

    Public Class ImportExceptionEventArgs
        Inherits EventArgs
        Public Sub New(message As String, exception As Exception)
            Me.Message = message
            Me.Exception = exception
        End Sub
        Public ReadOnly Property Message As String
        Public ReadOnly Property Exception As Exception
    End Class

    Public Class ImportProgressEventArgs
        Inherits EventArgs
        Public Sub New(message As String, Optional log As Object = Nothing)
            Me.Message = message
            Me.Log = log
        End Sub
        Public ReadOnly Property Message As String
        Public ReadOnly Property Log As Object
    End Class

    ''' <summary>
    ''' Imports a Telstra commission invoice: a CSV file whose lines are
    ''' "sale id,amount,description" (a first line that does not start with a number is a
    ''' header). Each line is matched to its sale, and the sale gets a note recording the
    ''' invoiced amount. Every line is reported as an ImportLogTelstraInvoice through
    ''' ProgressUpdate; a line that cannot be read is reported through ExceptionOccurred.
    ''' </summary>
    Public Class ExpandTelstraInvoiceImporter

        Public Event ExceptionOccurred As EventHandler(Of ImportExceptionEventArgs)
        Public Event ProgressUpdate As EventHandler(Of ImportProgressEventArgs)

        Private ReadOnly fSession As ExpandSession
        Private ReadOnly fFiles As New List(Of String)

        Public Sub New(session As ExpandSession)
            fSession = session
        End Sub

        ''' <summary>
        ''' Takes the invoice file, or every file of a folder.
        ''' </summary>
        Public Sub LoadFiles(path As String)
            If Directory.Exists(path) Then
                fFiles.AddRange(Directory.GetFiles(path))
            Else
                fFiles.Add(path)
            End If
        End Sub

        Public Function ProcessImportAsync(Optional commitChanges As Boolean = True) As Task
            Return Task.Run(Sub() ProcessImport(commitChanges))
        End Function

        Private Sub ProcessImport(commitChanges As Boolean)
            For Each file In fFiles
                RaiseEvent ProgressUpdate(Me, New ImportProgressEventArgs("Importing " & Path.GetFileName(file)))
                Dim lineNumber = 0
                For Each line In System.IO.File.ReadAllLines(file)
                    lineNumber += 1
                    If String.IsNullOrWhiteSpace(line) Then Continue For
                    Dim fields = line.Split(","c)
                    Dim saleId As Integer
                    If Not Integer.TryParse(fields(0).Trim, saleId) Then
                        If lineNumber = 1 Then Continue For
                        RaiseEvent ExceptionOccurred(Me, New ImportExceptionEventArgs($"{Path.GetFileName(file)} line {lineNumber}: no sale id", New FormatException(line)))
                        Continue For
                    End If
                    Try
                        ImportLine(file, saleId, fields)
                    Catch ex As Exception
                        RaiseEvent ExceptionOccurred(Me, New ImportExceptionEventArgs($"{Path.GetFileName(file)} line {lineNumber}: {ex.Message}", ex))
                    End Try
                Next
            Next
            If commitChanges Then fSession.CommitChanges()
        End Sub

        Private Sub ImportLine(file As String, saleId As Integer, fields As String())
            Dim log As New ImportLogTelstraInvoice With {
                .FileName = Path.GetFileName(file),
                .Amount = If(fields.Length > 1, Decimal.Parse(fields(1).Trim, CultureInfo.InvariantCulture), 0D),
                .Description = If(fields.Length > 2, String.Join(",", fields.Skip(2)).Trim, "")}
            Dim sale = fSession.GetObjectByKey(Of Sale)(saleId)
            If sale Is Nothing Then
                log.Message = "Sale not found"
            Else
                Dim note As New Note(fSession) With {.Sale = sale,
                    .Notes = $"Telstra invoice {log.FileName}: {log.Amount.ToString("c", CultureInfo.CurrentCulture)} {log.Description}".Trim}
                note.Save()
                log.Message = "Recorded on sale " & saleId
            End If
            RaiseEvent ProgressUpdate(Me, New ImportProgressEventArgs(log.Message, log))
        End Sub

    End Class

End Namespace
