''' <summary>
''' 資料 存放/搜尋/排序 功能類別
''' </summary>
Public Class CWfxItemData
    ' CWfxItemUI 比較事件
    Public Event OnCmpUI(Index1 As Long, Index2 As Long, ByRef CmpVal As Integer)
    ' CWfxItemUI 比較單一Key事件
    Public Event OnCmpKey(ByRef KeyX As Object, Index1 As Long, ByRef CmpVal As Integer)
    ''' <summary>
    ''' m_Pool holds the live records; m_Pbak holds the previous pool only while Remove runs Backup
    ''' and then Restore.
    ''' </summary>
    Private m_Pool As New CWfxItemPool
	Private m_Pbak As CWfxItemPool, m_Index As New CWfxItemPool
	''' <summary>
	''' 清除所有項目
	''' </summary>
	Public Sub Clear()
		If (m_Pool IsNot Nothing) Then
			' Remove(1, Count) makes Backup copy nothing and Restore start past the end, so the
			' pool is rebuilt empty.
			Remove(1, m_Pool.Count)
			m_Pool.ElementN = m_Pool.ElementN
		End If
	End Sub
	''' <summary>
	''' 清除指定項目
	''' </summary>
	''' <param name="Index"></param>
	''' <param name="Total"></param>
	Public Sub Remove(Index As Long, Optional Total As Long = 1)
        ' Remove rebuilds the pool instead of deleting in place. Backup keeps records 1 to
        ' Index-1, and Restore appends Index+Total to the end. With 5 records, Remove(2, 2) keeps
        ' records 1, 4 and 5. Restore relies on the m_Pbak that Backup sets, so this order is
        ' fixed.
        Backup(Index)
        Restore(Index, Total)
	End Sub
	''' <summary>
	''' 設定/取得 跟 每個元素 指定 可以放多少欄位
	''' </summary>
	Public WriteOnly Property ElementN As Integer
        Set(value As Integer)
			m_Pool.ElementN = value
		End Set
	End Property
	''' <summary>
	''' 資料 資料結構最大可放多少個CWfxItemPool Instance
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property PoolN() As Long
		Get
			Return m_Pool.PoolN
		End Get
	End Property
	''' <summary>
	''' CWfxItemPool 目前在取得/顯示第幾個元素
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property Count() As Long
		Get
			Return m_Pool.Count
		End Get
	End Property
	''' <summary>
	''' CWfxItemPool 目前在第幾個元素
	''' </summary>
	''' <value></value>
	Public WriteOnly Property PoolLoca() As Long
		Set(value As Long)
			m_Pool.PoolLoca() = value
		End Set
	End Property
	''' <summary>
	''' CWfxItemPool 項目計數器 最後一項
	''' </summary>
	''' <returns></returns>
    Default Public ReadOnly Property PoolUIs(PLoca As Long) As Collection
        Get
            Return m_Pool(PLoca)
        End Get
    End Property
	''' <summary>
	''' CWfxItemUI Collection增加 新欄位
	''' </summary>
	''' <param name="PLoca"></param>
	''' <param name="Index"></param>
	''' <returns></returns>
    Public ReadOnly Property PoolLists(PLoca As Long, Index As Long) As CWfxItemUI
        Get
            Return m_Pool.PoolLists(PLoca, Index)
        End Get
    End Property
	''' <summary>
	''' CWfxItemPool 存取指定元素 (已經新增欄位資料不要再寫入已經新增欄位資料)
	''' </summary>
	''' <param name="Index">值 有效範圍 : 1 - CWfxItemPool.Count</param>
	''' <returns>CWfxItemUI</returns>
    Public ReadOnly Property ListsEx(Index As Long) As CWfxItemUI
        Get
            Return m_Pool.ListsEx(Index)
        End Get
    End Property
    ''' <summary>
    ''' 存取指定元素 (ocument.All存取) 所有所有單位
    ''' </summary>
    ''' <param name="Index">值 有效範圍 : 1 - CWfxItemPool.Count</param>
    ''' <returns>CWfxItemUI</returns>
    Public ReadOnly Property Lists(Index As Long) As CWfxItemUI
        Get
            Return m_Pool.Lists(Index)
        End Get
    End Property
    Public Sub AppendItem()
		m_Pool.AppendItem()
		' This runs after AppendItem so that Lists(Count) is the record just added.
		m_Pool.Lists(m_Pool.Count)(m_Pool.ElementN) = ""
	End Sub
    Public Sub AppendUI(ItemUI As CWfxItemUI)
		m_Pool.AppendUI(ItemUI)
		If m_Pool.Lists(m_Pool.Count)(m_Pool.ElementN) Is Nothing Then m_Pool.Lists(m_Pool.Count)(m_Pool.ElementN) = ""
	End Sub
	''' <summary>
	''' 資料 加入 資料
	''' </summary>
	''' <param name="DataX"></param>
	Public Sub AppendData(ByRef DataX As CWfxItemData)
		Dim i As Integer

		' The For end is evaluated once, so DataX.Count is read before any record is appended.
		For i = 1 To DataX.Count
			AppendItem()
			Lists(Count).Copy(DataX.Lists(i))
		Next
	End Sub
    Public Sub SwapUI(Index1 As Long, Index2 As Integer)
		m_Pool.SwapUI(Index1, Index2)
	End Sub
	''' <summary>
	''' CWfxItemPool 資料 備份
	''' </summary>
	''' <param name="Index"></param>
    Public Sub Backup(Index As Long)
		' An Index above Count leaves both pools as they are.
		If Index < 0 Or Index > m_Pool.Count Then Return
		If m_Pbak IsNot Nothing Then m_Pbak = Nothing
		m_Pbak = m_Pool : m_Pool = New CWfxItemPool
		' The fresh pool must take the old field count before any record is appended to it.
		m_Pool.ElementN = m_Pbak.ElementN
		m_Pbak.PoolLoca = 1
		If Index > 1 Then
			Dim i As Long

			For i = 1 To Index - 1
				m_Pool.AppendUI(m_Pbak.ListsEx(i))
			Next
		End If
	End Sub
	''' <summary>
	''' CWfxItemPool 資料 還原
	''' </summary>
	''' <param name="Index"></param>
	''' <param name="Total"></param>
	Public Sub Restore(Index As Long, Optional Total As Long = 1)
		If Index = -1 Then Return
		If m_Pbak Is Nothing Then Return
		If Index > m_Pbak.Count Then Return
		m_Pbak.PoolLocaIndex = Index + Total
		Dim i As Long

        ' When Index + Total passes the old Count, nothing is appended and the pool keeps only the
        ' records before Index.
        For i = Index + Total To m_Pbak.Count
            m_Pool.AppendUI(m_Pbak.ListsEx(i))
        Next
        ' Dropping the backup makes a second Restore return at once.
        m_Pbak = Nothing
	End Sub
    ''' <summary>
    ''' CWfxItemUI 比較單一Key
    ''' </summary>
    ''' <param name="KeyX"></param>
    ''' <param name="Index1"></param>
    ''' <param name="CmpVal"></param>
    Private Sub CmpKey(ByVal KeyX As Object, Index1 As Long, ByVal CmpVal As Integer)
        Index1 += 1
        RaiseEvent OnCmpKey(KeyX, Index1, CmpVal)
    End Sub
    ''' <summary>
    ''' CWfxItemUI 比較二單位
    ''' </summary>
    ''' <param name="Index1">單位一</param>
    ''' <param name="Index2">單位二</param>
    ''' <param name="CmpVal">比較結果值</param>
    Private Sub CmpUI(Index1 As Long, Index2 As Long, ByRef CmpVal As Integer)
        ' The sort works on 0-based positions, but handlers always receive 1-based record indexes.
        ' A CmpVal above 0 means the first record belongs after the second.
        Index1 += 1 : Index2 += 1 ' 最小單位是1
        RaiseEvent OnCmpUI(Index1, Index2, CmpVal)
    End Sub
    ''' <summary>
    ''' CWfxItemUI 交換兩筆資料
    ''' </summary>
    ''' <param name="Index1">單位一</param>
    ''' <param name="Index2">單位二</param>
    Private Sub QSortSwapUI(Index1 As Long, Index2 As Integer)
		Index1 += 1 ' 最小單位是1
		Index2 += 1 ' 最小單位是1
		m_Pool.SwapUI(Index1, Index2)
	End Sub
	''' <summary>
	''' CWfxItemData 快速 排序 ; 只有100人時, 速度會比Bubble快 更快 ; 落跟Bubble差不多
	''' </summary>
	''' <param name="ElmMin">最小的筆數</param>
	''' <param name="ElmMax">最大的筆數</param>
    Private Sub QSortEx(ElmMin As Long, ElmMax As Long)
		Dim CmpVal As Integer

		' 只有兩個以上才排
		If ElmMin < ElmMax Then
			If ElmMax - ElmMin = 1 Then
				' 如果只有兩個資料則交換
				CmpUI(ElmMin, ElmMax, CmpVal)
				' 大的往後放
				If CmpVal > 0 Then QSortSwapUI(ElmMin, ElmMax)
            Else
                Dim i As Integer, j As Integer, idxp As Long
                ' Rnd is in [0, 1) and CLng rounds, so the result can reach ElmMax + 1. For 0 to
                ' 4, Rnd 0.95 gives CLng(4.75) = 5, which the next check clamps to 4.
                idxp = CLng(Rnd() * (ElmMax - ElmMin + 1)) + ElmMin
                ' 基準資料放到最後
                If idxp <> ElmMax Then
                    If idxp > ElmMax Then idxp = ElmMax
                    ' Every comparison below is made against the pivot parked at ElmMax.
                    QSortSwapUI(ElmMax, idxp)
                End If
                i = ElmMin : j = ElmMax
                ' i only moves up to j and j only moves down to i, so the partition ends with i
                ' equal to j.
                Do
                    Do While i < j
                        CmpUI(i, ElmMax, CmpVal)
                        ' 若找到較大的就換邊
                        If CmpVal > 0 Then Exit Do
                        ' 小值往前推
                        i += 1
                    Loop
                    Do While j > i
                        CmpUI(j, ElmMax, CmpVal)
                        ' 找到較小就換先前找到較大那個
                        If CmpVal < 0 Then Exit Do
                        ' 大值往後推
                        j -= 1
                    Loop
                    ' 若大於指定值搜尋繼續
                    If i < j Then QSortSwapUI(i, j)
                Loop While i < j
                ' 將最小資料放到基準資料
                If i <> ElmMax Then QSortSwapUI(i, ElmMax)

                ' 由於Qsort為遞迴函數 若使用較少的遞迴次數 較可提供速度 降低heap的使用
                ' 對資料較多的Qsort可以有此優化動作
                If (i - ElmMin) < (ElmMax - i) Then
                    ' Slot i now holds the pivot, so both halves leave it out.
                    QSortEx(ElmMin, i - 1)
                    QSortEx(i + 1, ElmMax)
                Else
                    QSortEx(i + 1, ElmMax)
                    QSortEx(ElmMin, i - 1)
                End If
            End If
        End If
	End Sub
	''' <summary>
	''' CWfxItemData 排序
	''' </summary>
	Public Sub QSort()
		' The sort uses 0-based positions. With fewer than two records nothing is compared, and
		' the order is whatever the OnCmpUI handler defines.
		QSortEx(0, Count - 1)
	End Sub
	''' <summary>
	''' CWfxItemData 二分搜尋
	''' </summary>
    ''' <param name="KeyX">要搜尋的鍵值</param>
	''' <returns>傳回找到 的 位置 ; -1 為沒找到 ; 使用QSort的順序排序</returns>
    Public Function BSearch(ByRef KeyX As Object) As Long
        Dim imin As Long, imax As Long, ImidPt As Long
        Dim idxp As Long, CmpVal As Integer

        ' The records must be in the order QSort produced with a matching OnCmpKey handler. The
        ' handler sets CmpVal below 0 when the key sorts before the record. The result is a
        ' 0-based position, one less than the index Lists expects.
        imax = Count - 1 : imin = 0 : CmpVal = -1
        ' The midpoint division gives a Double that is rounded when stored, so 0 and 3 give 1.5,
        ' stored as 2. The midpoint stays between imin and imax.
        Do While imax >= imin
            ' 求中間
            ImidPt = (imin + imax) / 2.0
            ' 用為鍵值決定 搜尋的位置
            RaiseEvent OnCmpKey(KeyX, ImidPt + 1, CmpVal)
            ' 若符合回傳
            If CmpVal = 0 Then Return ImidPt
            ' 若小於 調整最大
            If CmpVal < 0 Then
                imax = ImidPt - 1
            Else ' 若大於 調整最小
                imin = ImidPt + 1
            End If
        Loop
        ' 沒有這個資料 回傳 不存在
        Return -1
    End Function
    ''' <summary>
    ''' CWfxItemData 消除重複
    ''' </summary>
    Public Sub RemoveDuplicate()
        Dim Index As Long, CmpVal As Integer

        ' Only neighbouring records are compared, so duplicates are removed only where they sit
        ' next to each other, as they do after QSort.
        For Index = 1 To m_Pool.Count
            ' The For end was fixed at the starting Count, so this check stops the loop once
            ' removals have shrunk the pool.
            If (Index + 1) > m_Pool.Count Then Exit For
            RaiseEvent OnCmpUI(Index, Index + 1, CmpVal)
            ' 若資料相同消除
            If CmpVal = 0 Then
                Remove(Index + 1)
                ' Stepping back re-compares the same record with its new neighbour, so a run like
                ' A, A, A collapses to a single A.
                Index -= 1
            End If
        Next
    End Sub
End Class
