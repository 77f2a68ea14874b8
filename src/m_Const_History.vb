Option Strict Off
Option Explicit On


Module m_Const_History


    ''' <summary>
    ''' Fixed identifier and file extension for history files; being Const, their values are
    ''' compiled into every place that uses them.
    ''' </summary>
    Public Const gstrId_History As String = "CYMENEX_MAILPRO"
    Public Const gstrExtension_History As String = "mth"


    ''' <summary>
    ''' ComVisible(False) keeps this structure, and each structure below marked the same way, out of
    ''' COM exposure even when the assembly is COM-visible.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> Public Structure t_HistoryHead
        Dim ID As String           ' 履歴に記録するID
        Dim Ver As Integer          ' 履歴のバージョン
        Dim CreateTime As Date
        Dim CreateBookPath As String
        Dim CreateSheetName As String
        Dim CreateSheetArea As String
        Dim CreateSheetTitleArray As String   ' Excelシートのタイトル文字"着信者;件名;本文 ・・・・"
        Dim TestMode As Boolean
        Dim DeleteSendFileByTestMode As Boolean
        Dim Date_Start As Date           ' 送信開始日時 
        Dim Date_End As Date
        Dim SendAccountSetName As String  ' 使用したアカウント名

        ''※Ver.1.19以降4項目追加
        Dim Count_All As Integer         ' 全件数
        Dim Count_End As Integer         ' 送信済み件数
        Dim Count_Replace As Integer
        Dim Count_Attach As Integer
    End Structure

    ''' <summary>
    ''' Each optional setting pairs an _Enabled flag with separate value fields, so a value can be
    ''' held while its flag is False.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> Public Structure t_HistoryOption
        Dim StartTime_Enabled As Boolean
        Dim StartTime_Value As Date

        Dim Disposition_Enabled As Boolean

        Dim Delivery_Enabled As Boolean
        Dim Delivery_Value_Success As Boolean
        Dim Delivery_Value_Failure As Boolean
        Dim Delivery_Value_Delay As Boolean

        Dim ExpiryDate_Enabled As Boolean
        Dim ExpiryDate_Value As Date

        Dim PriorityIndex As Integer
        Dim Encode As String
        Dim Language As String
        Dim UserHeaders As String
    End Structure

    <System.Runtime.InteropServices.ComVisible(False)> Public Structure t_HistoryToOption
        Dim RemoveHidden_Enabled As Boolean

        Dim Mobile_Enabled As Boolean
        Dim Mobile_Type As Integer

        Dim NullCol_Enabled As Boolean
        Dim NullCol_Type As Integer
        Dim NullCol_ColOrFormula As String

        Dim Juhuku_Enabled As Boolean
        Dim Juhuku_Type As Integer
    End Structure


    <System.Runtime.InteropServices.ComVisible(False)> Public Structure t_HistoryAttach
        ''' <summary>
        ''' An array field in a structure starts as Nothing, so this holds no elements until the
        ''' filling code ReDims it; callers must test for Nothing before reading its bounds.
        ''' </summary>
        Dim Attach() As t_HistoryAttach_Attach
    End Structure

    <System.Runtime.InteropServices.ComVisible(False)> Public Structure t_HistoryAttach_Attach
        Dim Path As String
        Dim DynamicCreate As Boolean
        Dim PathByDynamicCreate As String
        ''※Ver.1.19以降2項目追加
        Dim Hidden As Boolean
        Dim HiddenId As String
    End Structure

    <System.Runtime.InteropServices.ComVisible(False)> Public Structure t_HistoryReplace
        Dim HistoryReplace() As t_HistoryReplace_Replace
    End Structure

    <System.Runtime.InteropServices.ComVisible(False)> Public Structure t_HistoryReplace_Replace
        Dim SearchText As String
        Dim ReplaceText As String
        Dim SendNull As Boolean
    End Structure

    <System.Runtime.InteropServices.ComVisible(False)> Public Structure t_HistoryDat
        Dim Subject As String
        Dim Body As String
        Dim BodyType As Integer
    End Structure

    <System.Runtime.InteropServices.ComVisible(False)> Public Structure t_HistoryDat_Rows
        ''' <summary>
        ''' Like Attach above, this is Nothing until sized; each element describes one row with its
        ''' address, name and replacement strings.
        ''' </summary>
        Dim Dat() As t_HistoryDat_Rows_Dat
    End Structure

    <System.Runtime.InteropServices.ComVisible(False)> Public Structure t_HistoryDat_Rows_Dat
        Dim RowPosition As Integer
        Dim Address As String
        Dim Name As String
        Dim ReplaceString() As String
    End Structure

    ''' <summary>
    ''' Holds State and SendDate as two separate arrays whose lengths the type does not keep equal,
    ''' unlike t_HistoryState, which holds one of each per element.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> Public Structure t_HistoryState_Until_1_17_00
        Dim State() As Byte
        Dim SendDate() As Date
    End Structure

    ''※Ver.1.19以降変更

    <System.Runtime.InteropServices.ComVisible(False)> Public Structure t_HistoryState
        ''' <summary>
        ''' A Byte, so any state code stored here must lie between 0 and 255.
        ''' </summary>
        Dim State As Byte
        Dim SendDate As Date
        ''' <summary>
        ''' Error text is held as raw bytes; turning it back into a String needs an encoding that
        ''' this structure does not record.
        ''' </summary>
        Dim ErrorStringByte() As Byte
    End Structure

    <System.Runtime.InteropServices.ComVisible(False)> Public Structure t_HistoryErrorString
        ''' <summary>
        ''' Same byte-array form as the error field of t_HistoryState, held on its own.
        ''' </summary>
        Dim ErrorStringByte() As Byte
    End Structure

End Module
