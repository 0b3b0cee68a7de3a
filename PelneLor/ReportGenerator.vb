Imports System.IO
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Xml.Linq
Imports Valtatia.Logging
Imports Valtatia.EmailTemplate

Public Class ReportGenerator

#Region "Init + local convenience routines"

    ''' <summary>
    ''' Each status goes into exactly one list, chosen by its Failed value at construction time, so
    ''' the two lists together hold every input status in its original order.
    ''' </summary>
    Private Class SortedStatuses
        Public Succeeded As List(Of clsTaskStatus)
        Public Failed As List(Of clsTaskStatus)

        Public Sub New(lstStatuses As List(Of clsTaskStatus))
            Succeeded = New List(Of clsTaskStatus)
            Failed = New List(Of clsTaskStatus)

            For Each tsStatus As clsTaskStatus In lstStatuses
                If tsStatus.Failed Then
                    Failed.Add(tsStatus)
                Else
                    Succeeded.Add(tsStatus)
                End If
            Next
        End Sub
    End Class

    Private m_strSuccessTemplate As String
    Private m_strFailureTemplate As String
    Private m_blnReportSuccess As Boolean
    Private m_blnReportFailure As Boolean

    ''' <summary>
    ''' The success and failure settings are independent, and a template is only used when its flag
    ''' is also on. For example, reporting failures only needs blnReportFailure True and a non-empty
    ''' strFailureTemplate.
    ''' </summary>
    Friend Sub New(strSuccessTemplate As String,
                   strFailureTemplate As String,
                   blnReportSuccess As Boolean,
                   blnReportFailure As Boolean)
        m_strSuccessTemplate = strSuccessTemplate
        m_strFailureTemplate = strFailureTemplate
        m_blnReportSuccess = blnReportSuccess
        m_blnReportFailure = blnReportFailure
    End Sub

    ''' <summary>
    ''' Wraps one Item element per status, in list order, under a single Report root, which is the
    ''' document the XSLT templates receive.
    ''' </summary>
    Private Function TaskStatusesToXml(lstTaskStatuses As List(Of clsTaskStatus)) As XElement
        Dim xeReport As XElement = New XElement("Report")

        For Each tsStatus As clsTaskStatus In lstTaskStatuses
            xeReport.Add(tsStatus.ToReportElementItem())
        Next

        Return xeReport
    End Function

#End Region

#Region "CaterCare report"

    Friend Async Function SendReportCaterCareAsync(ccsSupplier As CaterCareSupplier, lstStatuses As List(Of clsTaskStatus)) As Task
        'Sort statuses into succeeded and failed
        Dim ssStatuses As New SortedStatuses(lstStatuses)

        'Send the failure report
        Try
            ' The failure and success sends sit in separate Try blocks, so a failed failure e-mail
            ' is logged and the success e-mail is still attempted. With two failed and zero
            ' succeeded statuses, only the failure e-mail goes out.
            If m_blnReportFailure AndAlso Not String.IsNullOrEmpty(m_strFailureTemplate) AndAlso ssStatuses.Failed.Count > 0 Then
                Await SendReportAsync(m_strFailureTemplate, TaskStatusesToXml(ssStatuses.Failed), ccsSupplier.CaterCareEmailFailureTo)
            End If
        Catch ex As Exception
            Log.LogError("ReportGenerator.SendReportCaterCare", ex)
        End Try

        'Send the success report
        Try
            If m_blnReportSuccess AndAlso Not String.IsNullOrEmpty(m_strSuccessTemplate) AndAlso ssStatuses.Succeeded.Count > 0 Then
                Await SendReportAsync(m_strSuccessTemplate, TaskStatusesToXml(ssStatuses.Succeeded), ccsSupplier.CaterCareEmailSuccessTo)
            End If
        Catch ex As Exception
            Log.LogError("ReportGenerator.SendReportCaterCare", ex)
        End Try
    End Function

#End Region

#Region "Spotless report"

    ''' <summary>
    ''' Mirrors the CaterCare version step for step, but reads the recipient addresses from the
    ''' supplier's EmailFailureTo and EmailSuccessTo properties.
    ''' </summary>
    Friend Async Function SendReportSpotlessAsync(ssSupplier As SpotlessSupplier, lstStatuses As List(Of clsTaskStatus)) As Task
        'Sort statuses into succeeded and failed
        Dim ssStatuses As New SortedStatuses(lstStatuses)

        'Send the failure report
        Try
            If m_blnReportFailure AndAlso Not String.IsNullOrEmpty(m_strFailureTemplate) AndAlso ssStatuses.Failed.Count > 0 Then
                Await SendReportAsync(m_strFailureTemplate, TaskStatusesToXml(ssStatuses.Failed), ssSupplier.EmailFailureTo)
            End If
        Catch ex As Exception
            Log.LogError("ReportGenerator.SendReportSpotless", ex)
        End Try

        'Send the success report
        Try
            If m_blnReportSuccess AndAlso Not String.IsNullOrEmpty(m_strSuccessTemplate) AndAlso ssStatuses.Succeeded.Count > 0 Then
                Await SendReportAsync(m_strSuccessTemplate, TaskStatusesToXml(ssStatuses.Succeeded), ssSupplier.EmailSuccessTo)
            End If
        Catch ex As Exception
            Log.LogError("ReportGenerator.SendReportSpotless", ex)
        End Try
    End Function

#End Region

#Region "Spotless orders report"

    Friend Shared Async Function SendReportSpotlessOrdersAsync(lstSpotlessLog As List(Of DbSmsSpotlessLog)) As Task
        Try
            Dim xeReport As XElement = New XElement("SpotlessOrderLog")

            Dim xeItem As XElement
            For Each sslEntry As DbSmsSpotlessLog In lstSpotlessLog
                xeItem = New XElement("Item")

                ' Custom formats put the day first with two-digit day and month and a 24-hour
                ' clock. The "/" and ":" in these formats are replaced by the current culture's
                ' date and time separators.
                xeItem.Add(New XElement("Timestamp", sslEntry.Timestamp.ToString("dd/MM/yyyy HH:mm:ss")))
                xeItem.Add(New XElement("SpotlessOrderID", sslEntry.SpotlessOrderID))
                xeItem.Add(New XElement("SpotlessOrderDate", sslEntry.SpotlessOrderDate.ToString("dd/MM/yyyy")))
                xeItem.Add(New XElement("SpotlessDeliveryDate", sslEntry.SpotlessDeliveryDate.ToString("dd/MM/yyyy")))
                ' The If operator replaces only Nothing with "-", so an empty OrderSite or Error
                ' string stays empty in the XML.
                xeItem.Add(New XElement("OrderSite", If(sslEntry.OrderSite, "-")))
                xeItem.Add(New XElement("OrderID", If(sslEntry.OrderID.HasValue, sslEntry.OrderID.GetValueOrDefault, "-")))
                xeItem.Add(New XElement("Error", If(sslEntry.Error, "-")))

                xeReport.Add(xeItem)
            Next

            Await SendReportAsync("SpotlessOrderLog.xslt", xeReport, Settings.SpotlessOrdersReportEmailTo)
        Catch ex As Exception
            Log.LogError("ReportGenerator.SendReportSpotlessOrders", ex)
        End Try
    End Function

#End Region

#Region "Individual report processing methods"

    Friend Shared Async Function SendReportAsync(strTranslatorResource As String, xeBody As XElement, strEmailTo As String) As Task
        'Load the stylesheet in and process it into an e-mail message
        Dim tpReport As TemplateProcessor

        Dim reportAssembly As Assembly = GetType(ReportGenerator).Assembly
        Using sTranslator As Stream = reportAssembly.GetManifestResourceStream(reportAssembly.GetName().Name & "." & strTranslatorResource)
            tpReport = TemplateProcessor.FromStream(sTranslator)
        End Using
        ' The element is wrapped in a new XDocument so the template processes it as the document
        ' root.
        tpReport.Process(New XDocument(xeBody))

        'Send the message
        Await EmailProcessor.SendAsync(tpReport.AsMailMessage(Settings.EmailSender, strEmailTo, Nothing, Nothing), Nothing, Nothing)
    End Function

#End Region

End Class
