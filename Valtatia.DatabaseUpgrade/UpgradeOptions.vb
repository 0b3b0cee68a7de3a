''' <summary>
''' Holds the switches that decide which kinds of schema change are enabled for tables, columns,
''' primary keys, foreign keys, indexes and views. Each switch is a Boolean property backed by a
''' private field. Because the constructor does nothing, each default comes from that field's
''' initializer. Every switch defaults to True except the three foreign-key switches and
''' IndexesRemoveOld.
''' </summary>
Public Class UpgradeOptions

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Defaults to True. Tables have only an add switch, with none for adjusting or removing them.
    ''' </summary>
    Private _TablesAddNew As Boolean = True
    Public Property TablesAddNew As Boolean
        Get
            Return Me._TablesAddNew
        End Get
        Set(value As Boolean)
            Me._TablesAddNew = value
        End Set
    End Property

    ''' <summary>
    ''' The column switches split the change into separate parts: adding columns, data type, default
    ''' value, nullability and identity. Each part can be turned off without affecting the others,
    ''' and all five default to True.
    ''' </summary>
    Private _ColumnsAddNew As Boolean = True
    Public Property ColumnsAddNew As Boolean
        Get
            Return Me._ColumnsAddNew
        End Get
        Set(value As Boolean)
            Me._ColumnsAddNew = value
        End Set
    End Property

    Private _ColumnsAlterDataType As Boolean = True
    Public Property ColumnsAlterDataType As Boolean
        Get
            Return Me._ColumnsAlterDataType
        End Get
        Set(value As Boolean)
            Me._ColumnsAlterDataType = value
        End Set
    End Property

    Private _ColumnsSetDefaultValue As Boolean = True
    Public Property ColumnsSetDefaultValue As Boolean
        Get
            Return Me._ColumnsSetDefaultValue
        End Get
        Set(value As Boolean)
            Me._ColumnsSetDefaultValue = value
        End Set
    End Property

    Private _ColumnsSetNullable As Boolean = True
    Public Property ColumnsSetNullable As Boolean
        Get
            Return Me._ColumnsSetNullable
        End Get
        Set(value As Boolean)
            Me._ColumnsSetNullable = value
        End Set
    End Property

    Private _ColumnsSetIdentity As Boolean = True
    Public Property ColumnsSetIdentity As Boolean
        Get
            Return Me._ColumnsSetIdentity
        End Get
        Set(value As Boolean)
            Me._ColumnsSetIdentity = value
        End Set
    End Property

    ''' <summary>
    ''' Primary-key addition and removal both default to True, unlike index removal and every
    ''' foreign-key switch.
    ''' </summary>
    Private _PrimaryKeysAddNew As Boolean = True
    Public Property PrimaryKeysAddNew As Boolean
        Get
            Return Me._PrimaryKeysAddNew
        End Get
        Set(value As Boolean)
            Me._PrimaryKeysAddNew = value
        End Set
    End Property

    Private _PrimaryKeysRemoveOld As Boolean = True
    Public Property PrimaryKeysRemoveOld As Boolean
        Get
            Return Me._PrimaryKeysRemoveOld
        End Get
        Set(value As Boolean)
            Me._PrimaryKeysRemoveOld = value
        End Set
    End Property

    ''' <summary>
    ''' All three foreign-key switches default to False, so a caller has to set them explicitly
    ''' before any foreign-key change is enabled.
    ''' </summary>
    Private _ForeignKeysAddNew As Boolean = False
    Public Property ForeignKeysAddNew As Boolean
        Get
            Return Me._ForeignKeysAddNew
        End Get
        Set(value As Boolean)
            Me._ForeignKeysAddNew = value
        End Set
    End Property

    Private _ForeignKeysAdjustExisting As Boolean = False
    Public Property ForeignKeysAdjustExisting As Boolean
        Get
            Return Me._ForeignKeysAdjustExisting
        End Get
        Set(value As Boolean)
            Me._ForeignKeysAdjustExisting = value
        End Set
    End Property

    Private _ForeignKeysRemoveOld As Boolean = False
    Public Property ForeignKeysRemoveOld As Boolean
        Get
            Return Me._ForeignKeysRemoveOld
        End Get
        Set(value As Boolean)
            Me._ForeignKeysRemoveOld = value
        End Set
    End Property

    Private _IndexesAddNew As Boolean = True
    Public Property IndexesAddNew As Boolean
        Get
            Return Me._IndexesAddNew
        End Get
        Set(value As Boolean)
            Me._IndexesAddNew = value
        End Set
    End Property

    Private _IndexesAdjustExisting As Boolean = True
    Public Property IndexesAdjustExisting As Boolean
        Get
            Return Me._IndexesAdjustExisting
        End Get
        Set(value As Boolean)
            Me._IndexesAdjustExisting = value
        End Set
    End Property

    ''' <summary>
    ''' This is the only index switch that defaults to False; adding new indexes and adjusting
    ''' existing ones default to True.
    ''' </summary>
    Private _IndexesRemoveOld As Boolean = False
    Public Property IndexesRemoveOld As Boolean
        Get
            Return Me._IndexesRemoveOld
        End Get
        Set(value As Boolean)
            Me._IndexesRemoveOld = value
        End Set
    End Property

    ''' <summary>
    ''' Views have switches only for adding new ones and adjusting existing ones, matching
    ''' Sql.GenerateCreateView and Sql.GenerateAlterView. Both default to True.
    ''' </summary>
    Private _ViewsAddNew As Boolean = True
    Public Property ViewsAddNew As Boolean
        Get
            Return Me._ViewsAddNew
        End Get
        Set(value As Boolean)
            Me._ViewsAddNew = value
        End Set
    End Property

    Private _ViewsAdjustExisting As Boolean = True
    Public Property ViewsAdjustExisting As Boolean
        Get
            Return Me._ViewsAdjustExisting
        End Get
        Set(value As Boolean)
            Me._ViewsAdjustExisting = value
        End Set
    End Property


End Class
