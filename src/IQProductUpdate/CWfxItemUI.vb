''' <summary>
''' Holds one row of strings in an array indexed 0 to Max, plus one object slot. Max resizes the
''' array and keeps what is already there. Item returns "" for an index out of range and ignores
''' writes there. Copy overwrites this row with the object and the strings of another row.
''' </summary>
Public Class CWfxItemUI
    Private m_MaxN As Integer
    ''' <summary>
    ''' Two slots, 0 and 1, until Max is set.
    ''' </summary>
    Private m_Item(1) As String
    Private m_ObjX As Object

    Public WriteOnly Property Max() As Integer
        Set(ByVal value As Integer)
            Try
                m_MaxN = value
                ReDim Preserve m_Item(m_MaxN)
            Catch pEx As Exception
                MsgBox(Err.Description)
            End Try
        End Set
    End Property
    Public Property ObjX() As Object
        Get
            Try
                ObjX = m_ObjX
            Catch pEx As Exception
                ObjX = ""
            End Try
        End Get
        Set(ByVal value As Object)
            Try
                m_ObjX = value
            Catch pEx As Exception
            End Try
        End Set
    End Property
    Default Public Property Item(ByVal Index As Integer) As String
        Get
            Try
                Item = m_Item(Index)
            Catch pEx As Exception
                Item = ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                m_Item(Index) = value
            Catch pEx As Exception
            End Try
        End Set
    End Property
    Public Sub Copy(ByRef Src As CWfxItemUI)
        Try
            Dim I As Integer
            ' The loop runs to this instance's m_MaxN. Slots past the source's own range read as
            ' "" through its Item getter.
            For I = 0 To m_MaxN
                m_ObjX = Src.ObjX
                m_Item(I) = Src.Item(I)
            Next I
        Catch pEx As Exception
        End Try
    End Sub
End Class
