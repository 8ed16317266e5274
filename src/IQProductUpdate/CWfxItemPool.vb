''' <summary>
''' Holds CWfxItemUI objects in a chain of Collections of at most 500 each and addresses them by one
''' 1-based index that runs across all pools. AppendItem and AppendUI always add to the last pool
''' and open a new one through ReAlloc once it is full, so every earlier pool holds exactly 500.
''' Lists turns a global index into a pool and position by arithmetic. ListsEx instead uses a cursor
''' (m_PoolL, m_PlusN) set by PoolLoca or PoolLocaIndex, and moves it forward itself when reading
''' sequentially. Pools are numbered from 1, and slot 0 of the array is never filled.
''' </summary>
Public Class CWfxItemPool
    Private Const MAX_ELEMENT As Integer = 500
    ''' <summary>
    ''' Count of items in the pools before the cursor pool; ListsEx subtracts it from a global index
    ''' to get the position inside that pool.
    ''' </summary>
    Private m_PlusN As Int64
    Private m_PoolN As Int64
    Private m_PoolL As Int64
    Private m_PoolUI() As Collection
    Private m_ElemN As Integer

    Public ReadOnly Property PoolN() As Int64
        Get
            Return m_PoolN
        End Get
    End Property
    Public Property ElementN() As Integer
        Get
            Return m_ElemN
        End Get
        Set(ByVal value As Integer)
            m_ElemN = value
            ' Keeps the scratch item used by SwapUI as long as the items, so Copy moves every
            ' slot.
            m_TempUI.Max = m_ElemN
        End Set
    End Property
    '전체 건수를 갖는다.
    Public ReadOnly Property Count() As Int64
        Get
            Dim I As Int64
            Dim N As Int64

            N = 0
            ' Sums the pools from 1 to m_PoolN, the same range that ReAlloc fills.
            For I = 1 To m_PoolN
                N = N + m_PoolUI(I).Count
            Next
            Return N
        End Get
    End Property
    '사용할 Pool의 Location을 설정한다.
    Public WriteOnly Property PoolLoca() As Int64
        Set(ByVal value As Int64)
            m_PoolL = value
            If value < 1 Then
                m_PlusN = 0
            Else
                ' Example: PoolLoca = 3 gives m_PlusN = 1000, so ListsEx(1001) reads item 1 of
                ' pool 3.
                m_PlusN = (m_PoolL - 1) * MAX_ELEMENT
            End If
        End Set
    End Property
    '사용할 Pool의 Location을 Index로부터 계산해 낸다.
    Public WriteOnly Property PoolLocaIndex() As Int64
        Set(ByVal value As Int64)
            ' 500 stays in pool 1 and 501 opens pool 2, as in Lists; m_PlusN follows the pool.
            m_PoolL = ((value - 1) \ MAX_ELEMENT)
            m_PoolL = m_PoolL + 1
            ' Example: index 1234 gives (1233 \ 500) + 1 = pool 3 and m_PlusN = 1000, so
            ' ListsEx(1234) reads item 234 of pool 3.
            m_PlusN = (m_PoolL - 1) * MAX_ELEMENT
        End Set
    End Property
    'Iterator Pool
    Default Public ReadOnly Property PoolUIs(ByVal PLoca As Int64) As Collection
        Get
            ' A pool number outside 1..m_PoolN returns Nothing instead of raising.
            On Error Resume Next
            PoolUIs = m_PoolUI(PLoca)
        End Get
    End Property
    '한건에 대한 CWfxItemUI UInterface를 갖는다.
    Public ReadOnly Property PoolLists(ByVal PLoca As Int64, ByVal Index As Int64) As CWfxItemUI
        Get
            On Error Resume Next
            PoolLists = m_PoolUI(PLoca).Item(Index)
        End Get
    End Property
    '사용할 Pool의 Location은 계산안하고 바로 Index에 접근.
    Public ReadOnly Property ListsEx(ByVal Index As Int64) As CWfxItemUI
        Get
            On Error GoTo L0
            ' Works only while Index falls inside the cursor pool; Collection.Item raises
            ' otherwise and control jumps to L0.
            ListsEx = m_PoolUI(m_PoolL).Item(Index - m_PlusN)
            Exit Property
' Moves the cursor to the next pool and returns its first item. For sequential reads with the
' cursor on pool 1, index 501 fails, m_PlusN becomes 500 and m_PoolL 2, and item 1 of pool 2 is
' returned.
L0:
            On Error GoTo -1
            On Error GoTo L1
            m_PlusN = m_PoolL * MAX_ELEMENT
            m_PoolL = m_PoolL + 1
            ' Past the last pool the cursor wraps back to pool 1.
            If m_PoolL > m_PoolN Then
                m_PoolL = 1
                m_PlusN = 0
            End If
            ListsEx = m_PoolUI(m_PoolL).Item(1)
            Exit Property
L1:
            On Error GoTo -1
            ' If the next pool also fails, the cursor resets to pool 1; when even that read fails,
            ' Nothing is returned.
            On Error Resume Next
            m_PoolL = 1
            m_PlusN = 0
            ListsEx = m_PoolUI(m_PoolL).Item(1)
        End Get
    End Property
    '한건에 대한 CWfxItemUI UInterface를 갖는다.
    Public ReadOnly Property Lists(ByVal Index As Int64) As CWfxItemUI
        Get
            On Error Resume Next
            Dim S As Int64
            S = 0

            ' Subtracts 500 once per full pool. Example: 1001 gives S = 2 and Index = 1, which is
            ' item 1 of pool 3, while 500 stays item 500 of pool 1. An index of 0 or less stays in
            ' pool 1, fails there and returns Nothing.
            While Index > MAX_ELEMENT
                Index = Index - (MAX_ELEMENT)
                S = S + 1
            End While
            Lists = m_PoolUI(S + 1).Item(Index)
        End Get
    End Property
    Public Sub New()
        m_PlusN = 0
        m_ElemN = 1
        m_TempUI.Max = 1
        ' Starts with one empty pool, so m_PoolUI(m_PoolN) exists before the first append.
        ReAlloc()
    End Sub
    '각 pool의 최고 Elemn관리는, Pool array노드의 필요에 의해 생성되며,그 길이를 관리한다.
    Private Sub ReAlloc()
        m_PoolN = m_PoolN + 1
        ReDim Preserve m_PoolUI(m_PoolN)
        m_PoolUI(m_PoolN) = New Collection
    End Sub
    '새로운 폴의 생성은, 최대 Elem갯수와 같아졌을때 생성되며, PoolN은 계속 증가한다.
    Public Sub AppendItem()
        Try
            ' A new pool opens only when the last one is full, which keeps the 500-per-pool layout
            ' that Lists and PoolLocaIndex rely on.
            If m_PoolUI(m_PoolN).Count >= MAX_ELEMENT Then
                ReAlloc()
            End If
            Dim pUI As New CWfxItemUI
            pUI.Max = m_ElemN
            m_PoolUI(m_PoolN).Add(pUI)
        Catch pEx As Exception
        End Try
    End Sub
    Public Sub AppendUI(ByRef ItemUI As CWfxItemUI)
        Try
            If m_PoolUI(m_PoolN).Count >= MAX_ELEMENT Then
                ReAlloc()
            End If
            ' Adds the given instance itself, so later changes through the caller's reference show
            ' in the pool.
            m_PoolUI(m_PoolN).Add(ItemUI)
        Catch pEx As Exception
        End Try
    End Sub

    Dim m_TempUI As New CWfxItemUI
    Public Sub SwapUI(ByVal Index1 As Int64, ByVal Index2 As Int64)
        m_TempUI.Copy(Lists(Index1))
        Lists(Index1).Copy(Lists(Index2))
        ' Swaps contents through Copy rather than swapping references, so objects the caller
        ' already holds keep their positions.
        Lists(Index2).Copy(m_TempUI)
    End Sub
End Class
