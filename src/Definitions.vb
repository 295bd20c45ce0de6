''' <summary>
''' Every member is Const, so each value is compiled into the code that uses it. Projects
''' referencing these must be rebuilt after a value changes.
''' </summary>
Public Class Definitions

#Region "フォルダ/ファイルパス"
    ''' <summary>
    ''' [SERVER NAME]
    ''' </summary>
    Public Const SERVER_NAME As String = "127.0.0.1"

    ''' <summary>
    ''' [Company files path]
    ''' </summary>
    Public Const COMPANY_FILES_PATH As String = "OBBEREX_Customer_Management_System\MyCompany"

    ''' <summary>
    ''' [Document files path]
    ''' </summary>
    Public Const DOC_FILES_PATH As String = "OBBEREX_Customer_Management_System\DOC_FILES"
#End Region


#Region "マスター管理テーブル識別キー"
    ''' <summary>
    ''' [部位]
    ''' </summary>
    Public Const NAME_BUI As String = "BUI"

    ''' <summary>
    ''' [販促種類]
    ''' </summary>
    Public Const NAME_EGS As String = "EGS"
    ''' <summary>
    ''' The EGS and HMK display names sit beside their keys, while the other display names are
    ''' grouped further down.
    ''' </summary>
    Public Const STR_NAME_EGS As String = "販促種類"

    ''' <summary>
    ''' [業種]
    ''' </summary>
    Public Const NAME_GYS As String = "GYS"

    ''' <summary>
    ''' [ハウスメーカー]
    ''' </summary>
    Public Const NAME_HMK As String = "HMK"
    Public Const STR_NAME_HMK As String = "ハウスメーカー"

    ''' <summary>
    ''' [引合区分]
    ''' </summary>
    Public Const NAME_JNK As String = "JNK"

    ''' <summary>
    ''' [器具]
    ''' </summary>
    Public Const NAME_KIG As String = "KIG"

    ''' <summary>
    ''' [工事形態]
    ''' </summary>
    Public Const NAME_KJT As String = "KJT"

    ''' <summary>
    ''' [建築形態]
    ''' </summary>
    Public Const NAME_KKT As String = "KKT"

    ''' <summary>
    ''' [建築構造]
    ''' </summary>
    Public Const NAME_KKZ As String = "KKZ"

    ''' <summary>
    ''' [家族形態]
    ''' </summary>
    Public Const NAME_KZK As String = "KZK"

    ''' <summary>
    ''' [間取り]
    ''' </summary>
    Public Const NAME_MDR As String = "MDR"

    ''' <summary>
    ''' [メーカー]
    ''' </summary>
    Public Const NAME_MKA As String = "MKA"

    ''' <summary>
    ''' [職種]
    ''' </summary>
    Public Const NAME_SKG As String = "SKG"

    ''' <summary>
    ''' [所有形態]
    ''' </summary>
    Public Const NAME_SKT As String = "SKT"

    ''' <summary>
    ''' [診断]
    ''' </summary>
    Public Const NAME_SMD As String = "SMD"

    ''' <summary>
    ''' [診断器具]
    ''' </summary>
    Public Const NAME_SMS As String = "SMS"

    ''' <summary>
    ''' [土地単位]
    ''' </summary>
    Public Const NAME_TTN As String = "TTN"

    ''' <summary>
    ''' [続柄]
    ''' </summary>
    Public Const NAME_ZKG As String = "ZKG"

#End Region


#Region "ステータス"

    ''' <summary>
    ''' Numbering starts at 1 with no member for 0, so an unassigned eStatus variable (0) matches no
    ''' status. The numbers are set explicitly, so reordering members does not change them.
    ''' </summary>
    Public Enum eStatus
        STATUS_NEGOTIATIONS = 1
        STATUS_ORDER = 2
        STATUS_DELIVERY = 3
        STATUS_CANCEL = 4
        STATUS_STOP = 5
        STATUS_DEFERMENT = 6
    End Enum

#End Region

    '画面名
    Public Const STR_NAME_BUI As String = "部位"
    ''' <summary>
    ''' Every NAME_ key has an STR_NAME_ display name with the same suffix. Add both together when
    ''' adding a table.
    ''' </summary>
    Public Const STR_NAME_GYS As String = "業種"
    Public Const STR_NAME_KIG As String = "器具"
    Public Const STR_NAME_KJT As String = "工事形態"
    Public Const STR_NAME_KKT As String = "建築形態"
    Public Const STR_NAME_KKZ As String = "建築構造"
    Public Const STR_NAME_KZK As String = "家族形態"
    Public Const STR_NAME_MDR As String = "間取り"
    Public Const STR_NAME_MKA As String = "メーカー"
    Public Const STR_NAME_SKG As String = "職種"
    Public Const STR_NAME_SKT As String = "所有形態"
    Public Const STR_NAME_SMD As String = "診断"
    Public Const STR_NAME_SMS As String = "診断器具"
    Public Const STR_NAME_TTN As String = "土地単位"
    Public Const STR_NAME_JNK As String = "引合区分"
    Public Const STR_NAME_ZKG As String = "続柄"

    '集計表用システム定数
    Public Const BUSINESS_GROUP_NAME As String = "営業グループ"
End Class
