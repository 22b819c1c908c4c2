Option Explicit On 

Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' The attribute dialog for a new feature: a type chosen from the list and a free comment.
''' </summary>
Public Class EditForm

    Public Sub SetTypeList(ByVal pList As IStringArray)
        Dim i As Integer
        cbType.Items.Clear()
        For i = 0 To pList.Count - 1
            cbType.Items.Add(pList.Element(i))
        Next
    End Sub

    ''' <summary>
    ''' The chosen type name, "" when none was chosen.
    ''' </summary>
    Public Function GetTypeValue() As String
        Return cbType.Text
    End Function

    Public Function GetCommentValue() As String
        Return tbComment.Text
    End Function
End Class
