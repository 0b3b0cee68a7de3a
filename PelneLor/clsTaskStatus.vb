' Base class for one task's outcome. It holds a failed flag, at most one overall failure reason
' and a list of per-item failure messages, and turns them into an Item element for the report
' XSLT. A subclass supplies its own fields through CompileReport. Both SetFailure and
' AddItemFailure mark the status as failed, which decides which report it goes into.
Imports System.Xml
Imports System.Xml.Linq

Public MustInherit Class clsTaskStatus

    ''' <summary>
    ''' Setting Failed back to False leaves the reason and items in place, so a status counted as
    ''' succeeded can still emit failure elements.
    ''' </summary>
    Private m_blnFailed As Boolean = False
    Private m_strFailureReason As String = Nothing
    Private m_lstFailureItems As List(Of String) = New List(Of String)()

    'Report data
    Private m_xdReport As XmlDocument
    Private m_xeItem As XmlElement

    'Task completion
    Public Property Failed As Boolean
        Get
            Return m_blnFailed
        End Get
        Set(blnValue As Boolean)
            m_blnFailed = blnValue
        End Set
    End Property

    Public Property FailureReason As String
        Get
            Return m_strFailureReason
        End Get
        Set(strValue As String)
            m_strFailureReason = strValue
        End Set
    End Property

    Public ReadOnly Property FailureItems As List(Of String)
        Get
            Return m_lstFailureItems
        End Get
    End Property

    ''' <summary>
    ''' A second call replaces the earlier reason; only one FailureReason element is ever written.
    ''' </summary>
    Public Sub SetFailure(strFailureReason As String)
        m_blnFailed = True
        m_strFailureReason = strFailureReason
    End Sub

    ''' <summary>
    ''' Item messages build up in call order, and each one becomes its own FailureItem element.
    ''' </summary>
    Public Sub AddItemFailure(strFailureReason As String)
        m_blnFailed = True
        m_lstFailureItems.Add(strFailureReason)
    End Sub

    'Report generation
    Protected MustOverride Sub CompileReport(xeItem As XElement)

    ''' <summary>
    ''' Builds the element in the order subclass fields, then the optional reason, then the items.
    ''' For example, one SetFailure call and two AddItemFailure calls give an Item with the subclass
    ''' elements, one FailureReason and two FailureItem children.
    ''' </summary>
    Public Function ToReportElementItem() As XElement
        'Compile the basic element
        Dim xeItem As XElement = New XElement("Item")

        'Compile the task-specific report
        CompileReport(xeItem)

        'Add a failure if necessary
        If m_strFailureReason IsNot Nothing Then
            xeItem.Add(New XElement("FailureReason", m_strFailureReason))
        End If

        'Add failure items
        For Each strFailureItem In m_lstFailureItems
            xeItem.Add(New XElement("FailureItem", strFailureItem))
        Next

        Return xeItem
    End Function

End Class
