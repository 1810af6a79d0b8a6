' Holds the display and lookup data for one tree node: its label, value, level, key, description,
' tooltip, category, source, target and an integer index of its parent node. Every property is a
' plain field wrapper with no validation. Clone copies all ten properties into a new instance, so
' a node can be duplicated without sharing any state with the original.
Partial Public Class TreeNodeData
    Implements ICloneable


#Region "Declarations"

#End Region

#Region "Properties"


    ''' <summary>
    ''' Has no initializer, so it starts at 0 until set through ParentNodeIndex.
    ''' </summary>
    Private _ParentNodeIndex As Integer

    Private _label As String = String.Empty
    ''' <summary>
    ''' The setter is Friend, so code outside this assembly can read the label but not change it.
    ''' </summary>
    Public Property Label As String
        Get
            Return _label
        End Get
        Friend Set(ByVal value As String)
            _label = value
        End Set
    End Property

    Private _value As String = String.Empty
    Public Property Value As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            _value = value
        End Set
    End Property

    Private _level As Integer = 0
    Public Property Level As Integer
        Get
            Return _level
        End Get
        Set(ByVal value As Integer)
            _level = value
        End Set
    End Property

    Private _key As String = String.Empty
    Public Property Key As String
        Get
            Return _key
        End Get
        Set(ByVal value As String)
            _key = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other string fields, this one has no initializer, so it stays Nothing until
    ''' assigned, and Clone carries that Nothing across.
    ''' </summary>
    Private _description As String
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Private _tooltip As String = String.Empty
    Public Property Tooltip As String
        Get
            Return _tooltip
        End Get
        Set(ByVal value As String)
            _tooltip = value
        End Set
    End Property

    Private _category As String = String.Empty
    Public Property Category As String
        Get
            Return _category
        End Get
        Set(ByVal value As String)
            _category = value
        End Set
    End Property

    Private _source As String = String.Empty
    Public Property Source As String
        Get
            Return _source
        End Get
        Set(ByVal value As String)
            _source = value
        End Set
    End Property

    Private _target As String = String.Empty
    Public Property Target As String
        Get
            Return _target
        End Get
        Set(ByVal value As String)
            _target = value
        End Set
    End Property

    ''' <summary>
    ''' Holds an index rather than a reference to the parent, so a clone keeps the same number and
    ''' only points at the right parent where that index means the same thing.
    ''' </summary>
    Friend Property ParentNodeIndex() As Integer
        Get
            Return _ParentNodeIndex
        End Get
        Set(ByVal value As Integer)
            _ParentNodeIndex = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns Object to satisfy ICloneable, so callers must cast the result back to TreeNodeData.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim newObject As New TreeNodeData
        newObject.Key = Key
        newObject.Level = Level
        newObject.Value = Value
        newObject.Label = Label
        newObject.Description = Description
        newObject.Tooltip = Tooltip
        newObject.ParentNodeIndex = ParentNodeIndex
        newObject.Target = Target
        newObject.Category = Category
        newObject.Source = Source
        Return newObject
    End Function
End Class
