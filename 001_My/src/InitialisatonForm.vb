Imports System.IO

''' <summary>
''' Runs the initialisation on Load and shows its result.
''' </summary>
Public Class InitialisatonForm

    Private Sub InitialisatonForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim log As New List(Of String)
        Dim exceptions As New List(Of Exception)
        Dim reader As New DongleReader()
        Dim store As ItemStore = Nothing
        Try
            Dim result As ResultItem = reader.ReadDongles()
            log.Add(String.Format("{0} {1}", result.GetStatus(), result.GetCode()))
            store = New ItemStore("Dongles.xml", reader.GetEntries())
            store.SaveTo()
            If File.Exists("StartupContext.xml") Then
                log.Add(New LoadedDocument("StartupContext.xml").ToText())
            End If
        Catch ex As Exception
            exceptions.Add(ex)
            Dim errorSink As New ExceptionSink("InitialisationError.txt", ex)
            errorSink.SaveTo()
        End Try

        Dim results As New Results(Of Integer()) With {
            .AdditionalInfo = reader.GetEntries().Select(Function(d As IDescribable) d.GetId()).ToArray(),
            .Log = log,
            .Exceptions = exceptions}
        Dim report As New InstallReport("InitialisationLog.xml", results)
        report.SaveTo()

        Dim text As String
        If HasFlag() Then
            text = report.ToText()
        Else
            Dim lines As New List(Of String) From {New SummaryReader(store).GetSummary()}
            lines.AddRange(reader.GetEntries().Select(Function(d As IDescribable) d.GetDescription()))
            text = String.Join(Environment.NewLine, lines)
        End If
        txtSummary.Text = text
        Dim textSink As New TextSink("Initialisation.txt", text)
        textSink.SaveTo()
    End Sub
End Class
