''' <summary>
''' For example, "A:RUN(Copy, x, y, z);" gives CheckID "A", CmdID "RUN", ActionKey "Copy" and
''' ActionVal1 to ActionVal3 "x", "y", "z". Text after ")" is ignored.
''' </summary>
Public Class CUpdateCmd
    'Class for parser command's string
    'command's format :  [Command ID]:cmid(ActionKey,ActionVal1,ActionVal2,ActionVal3);
    Private Enum PART_UI
        CheckID = 0
        CmdID = 1
        ActionKey = 2
        ActionVal1 = 3
        ActionVal2 = 4
        ActionVal3 = 5
    End Enum
    ''' <summary>
    ''' Six slots, indexed 0 to 5 by PART_UI.
    ''' </summary>
    Private m_SzPart(5) As String

    Public Sub New()
        Clear()
    End Sub

    Public ReadOnly Property CheckID() As String
        Get
            Return (m_SzPart(PART_UI.CheckID))
        End Get
    End Property

    Public ReadOnly Property CmdID() As String
        Get
            Return (m_SzPart(PART_UI.CmdID))
        End Get
    End Property

    Public ReadOnly Property ActionKey() As String
        Get
            Return (m_SzPart(PART_UI.ActionKey))
        End Get
    End Property

    Public ReadOnly Property ActionVal1() As String
        Get
            Return (m_SzPart(PART_UI.ActionVal1))
        End Get
    End Property

    Public ReadOnly Property ActionVal2() As String
        Get
            Return (m_SzPart(PART_UI.ActionVal2))
        End Get
    End Property

    Public ReadOnly Property ActionVal3() As String
        Get
            Return (m_SzPart(PART_UI.ActionVal3))
        End Get
    End Property

    Public Sub Clear()
        m_SzPart(PART_UI.CheckID) = ""
        m_SzPart(PART_UI.CmdID) = ""
        m_SzPart(PART_UI.ActionKey) = ""
        m_SzPart(PART_UI.ActionVal1) = ""
        m_SzPart(PART_UI.ActionVal2) = ""
        m_SzPart(PART_UI.ActionVal3) = ""
    End Sub

    Public Function Parse(ByVal SzBuff As String) As Boolean
        Dim X As Integer

        ' Empty input, or input without ":", returns True and sets nothing. Parse never calls
        ' Clear, so call Clear before reusing an instance or old parts remain.
        If SzBuff.Length = 0 Then Return (True)
        X = SzBuff.IndexOf(":")

        If (X >= 0) Then
            m_SzPart(PART_UI.CheckID) = SzBuff.Substring(0, X)
            SzBuff = SzBuff.Remove(0, X + 1)
            If (GetCmd(SzBuff) = False) Then Return (False)
        End If

        Return (True)
    End Function

    ''' <summary>
    ''' Returns False only when "(" is missing. Without ")" only CmdID is set and the result is
    ''' still True. Text after a fourth comma is dropped.
    ''' </summary>
    Private Function GetCmd(ByRef SzBuff As String) As Boolean
        Dim X As Integer

        X = SzBuff.IndexOf("(")

        If (X >= 0) Then
            m_SzPart(PART_UI.CmdID) = SzBuff.Substring(0, X)
            SzBuff = SzBuff.Remove(0, X + 1)

            X = SzBuff.IndexOf(")")
            If (X >= 0) Then
                ' Trim strips spaces around the argument list, and each remainder is trimmed again
                ' after every comma.
                SzBuff = Trim(SzBuff.Substring(0, X))

                X = SzBuff.IndexOf(",")
                If (X >= 0) Then
                    m_SzPart(PART_UI.ActionKey) = SzBuff.Substring(0, X)
                    SzBuff = Trim(SzBuff.Remove(0, X + 1))

                    X = SzBuff.IndexOf(",")
                    If (X >= 0) Then
                        m_SzPart(PART_UI.ActionVal1) = SzBuff.Substring(0, X)
                        SzBuff = Trim(SzBuff.Remove(0, X + 1))

                        X = SzBuff.IndexOf(",")
                        If (X >= 0) Then
                            m_SzPart(PART_UI.ActionVal2) = SzBuff.Substring(0, X)
                            SzBuff = Trim(SzBuff.Remove(0, X + 1))

                            X = SzBuff.IndexOf(",")
                            If (X >= 0) Then
                                m_SzPart(PART_UI.ActionVal3) = SzBuff.Substring(0, X)
                            Else
                                m_SzPart(PART_UI.ActionVal3) = SzBuff
                            End If
                        Else
                            m_SzPart(PART_UI.ActionVal2) = SzBuff
                        End If
                    Else
                        m_SzPart(PART_UI.ActionVal1) = SzBuff
                    End If
                Else
                    m_SzPart(PART_UI.ActionKey) = SzBuff
                End If
            End If

            Return (True)
        End If

        Return (False)
    End Function
End Class
