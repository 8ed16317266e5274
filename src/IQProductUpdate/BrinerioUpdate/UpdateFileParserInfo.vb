Namespace BrinerioUpdate
''' <summary>
''' Being a Structure, assigning it copies both fields as independent values.
''' </summary>
Public Structure UpdateFileParserInfo
    Dim Readme As String         '파일명 - 파일 설정정보가 들어 있음
    Dim fileFullPath As String   '설정정보 디렉토리
End Structure
End Namespace
