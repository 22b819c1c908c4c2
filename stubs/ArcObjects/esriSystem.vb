' Stand-in for the GIS host's object model (namespace esriSystem): only what TestLayer and the
' host stand-in call.
Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriDrawPhase
        esriDPGeography = 1
    End Enum

    Public Enum esriUnits
        esriInches = 1
    End Enum

    Public Interface ITrackCancel
    End Interface

    ''' <summary>
    ''' Only Count, Element and Add exist in this stub; the host's ILongArray and IStringArray also
    ''' have Insert, Remove and RemoveAll.
    ''' </summary>
    Public Interface ILongArray
        ReadOnly Property Count As Integer
        ReadOnly Property Element(index As Integer) As Integer
        Sub Add(value As Integer)
    End Interface

    Public Interface IStringArray
        ReadOnly Property Count As Integer
        ReadOnly Property Element(index As Integer) As String
        Sub Add(value As String)
    End Interface

    Public Interface IPropertySet
        Sub SetProperty(name As String, value As Object)
        Function GetProperty(name As String) As Object
    End Interface

    Public Interface UID
        Property Value As Object
    End Interface

    Public Interface IVariantStream
        Function Read() As Object
        Sub Write(value As Object)
    End Interface

    Public Interface IPersistVariant
        ReadOnly Property ID As UID
        Sub Load(Stream As IVariantStream)
        Sub Save(Stream As IVariantStream)
    End Interface

    Public Class LongArray
        Implements ILongArray
        Private ReadOnly m_list As New List(Of Integer)

        Public ReadOnly Property Count As Integer Implements ILongArray.Count
            Get
                Return m_list.Count
            End Get
        End Property

        Public ReadOnly Property Element(index As Integer) As Integer Implements ILongArray.Element
            Get
                Return m_list(index)
            End Get
        End Property

        Public Sub Add(value As Integer) Implements ILongArray.Add
            m_list.Add(value)
        End Sub
    End Class

    Public Class StrArrayClass
        Implements IStringArray
        Private ReadOnly m_list As New List(Of String)

        Public ReadOnly Property Count As Integer Implements IStringArray.Count
            Get
                Return m_list.Count
            End Get
        End Property

        Public ReadOnly Property Element(index As Integer) As String Implements IStringArray.Element
            Get
                Return m_list(index)
            End Get
        End Property

        Public Sub Add(value As String) Implements IStringArray.Add
            m_list.Add(value)
        End Sub
    End Class

    Public Class PropertySet
        Implements IPropertySet
        Private ReadOnly m_values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub SetProperty(name As String, value As Object) Implements IPropertySet.SetProperty
            m_values(name) = value
        End Sub

        Public Function GetProperty(name As String) As Object Implements IPropertySet.GetProperty
            Return m_values(name)
        End Function
    End Class

    Public Class UIDClass
        Implements UID
        Public Property Value As Object Implements UID.Value
    End Class

    ''' <summary>A document's stream kept in memory: values are read back in the order written; reading past the end throws.</summary>
    Public Class VariantStream
        Implements IVariantStream
        Private ReadOnly m_values As New List(Of Object)
        Private m_iNext As Integer

        Public Function Read() As Object Implements IVariantStream.Read
            If m_iNext >= m_values.Count Then Throw New IO.EndOfStreamException("Nothing more to read in the stream.")
            m_iNext += 1
            Return m_values(m_iNext - 1)
        End Function

        Public Sub Write(value As Object) Implements IVariantStream.Write
            m_values.Add(value)
        End Sub
    End Class

End Namespace
