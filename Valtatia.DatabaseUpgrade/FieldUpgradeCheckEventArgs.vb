Option Compare Binary
Option Explicit On
Option Strict On

''' <summary>
''' Event arguments for a FieldUpgradeRequired event.
''' </summary>
Public Class FieldUpgradeCheckEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' All four values are set once by the Friend constructor and exposed read-only. Only code
    ''' in this assembly can create these arguments, and handlers cannot change them.
    ''' </summary>
    Private _Table As String
    Private _Column As String
    Private _TargetColumn As Column
    Private _SourceColumn As Column

    ''' <summary>
    ''' Table name in target database.
    ''' </summary>
    Public ReadOnly Property Table() As String
        Get
            Return _Table
        End Get
    End Property

    ''' <summary>
    ''' Column to be checked.
    ''' </summary>
    Public ReadOnly Property Column() As String
        Get
            Return _Column
        End Get
    End Property

    ''' <summary>
    ''' Target database properties for the column.
    ''' </summary>
    Public ReadOnly Property TargetColumn() As Column
        Get
            Return _TargetColumn
        End Get
    End Property

    ''' <summary>
    ''' Source database properties for the column.
    ''' </summary>
    Public ReadOnly Property SourceColumn() As Column
        Get
            Return _SourceColumn
        End Get
    End Property

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="strTable">Table name.</param>
    ''' <param name="strColumn">Column name.</param>
    ''' <param name="cTargetColumn">Target column.</param>
    ''' <param name="cSourceColumn">Source column.</param>
    Friend Sub New(ByVal strTable As String, ByVal strColumn As String, ByVal cTargetColumn As Column, ByVal cSourceColumn As Column)
        ' The table and column names are passed separately from the two Column objects and
        ' stored as given. Nothing here checks that they match each other or that either
        ' Column is set.
        _Table = strTable
        _Column = strColumn
        _TargetColumn = cTargetColumn
        _SourceColumn = cSourceColumn
    End Sub

End Class
