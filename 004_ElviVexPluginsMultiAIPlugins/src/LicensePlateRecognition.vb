' Defines the JSON request bodies for license plates: querying plate records, adding or changing a
' record, querying matching lists, and setting a group name. Each property is a plain pass-through
' to a private backing field. Its JsonProperty attribute fixes the snake_case key that
' Newtonsoft.Json writes and reads, so the wire format depends on those strings, not on the Visual
' Basic names. The private fields carry no attribute, so the serializer does not emit them and
' each value appears once. No setter validates or converts input; dates, flags and type codes
' travel as the strings the caller supplies.
Imports Newtonsoft.Json

''' <summary>
''' Body for querying plate records; every filter is a string, and it also carries whatever
''' BaseRequest contributes to the serialized body.
''' </summary>
Public Class GetLicensePlateRequest
    Inherits BaseRequest

    ''' <summary>
    ''' No trimming or case change is applied, so the plate text is sent exactly as the caller wrote
    ''' it.
    ''' </summary>
    Private _LicensePlateNumber As String
    ''' <summary>
    ''' 车牌号 (可为空 为空时默认查询所有车牌)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("license_plate_number")> Public Property LicensePlateNumber As String
        Get
            Return _LicensePlateNumber
        End Get
        Set(value As String)
            _LicensePlateNumber = value
        End Set
    End Property

    Private _PlateListID As String
    ''' <summary>
    ''' 布控库名称   O
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("plate_list_id")> Public Property PlateListID As String
        Get
            Return _PlateListID
        End Get
        Set(value As String)
            _PlateListID = value
        End Set
    End Property

    Private _Country As String
    ''' <summary>
    ''' 国家   O
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("country")> Public Property Country As String
        Get
            Return _Country
        End Get
        Set(value As String)
            _Country = value
        End Set
    End Property

    Private _IssuingEntity As String
    ''' <summary>
    ''' 发牌机关 O
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("issuing_entity")> Public Property IssuingEntity As String
        Get
            Return _IssuingEntity
        End Get
        Set(value As String)
            _IssuingEntity = value
        End Set
    End Property

    Private _OwnerFirstName As String
    ''' <summary>
    ''' 车主名字 O
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("owner_first_name")> Public Property OwnerFirstName As String
        Get
            Return _OwnerFirstName
        End Get
        Set(value As String)
            _OwnerFirstName = value
        End Set
    End Property

    Private _OwnerLastName As String
    ''' <summary>
    ''' 车主姓氏 O
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("owner_last_name")> Public Property OwnerLastName As String
        Get
            Return _OwnerLastName
        End Get
        Set(value As String)
            _OwnerLastName = value
        End Set
    End Property

    Private _GroupName As String
    ''' <summary>
    ''' 分组组名称  O
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("group_name")> Public Property GroupName As String
        Get
            Return _GroupName
        End Get
        Set(value As String)
            _GroupName = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as free text with no parsing; a range must already be written in the day-month-year
    ''' form the summary gives, and nothing here rejects a malformed value.
    ''' </summary>
    Private _ExpireDate As String
    ''' <summary>
    ''' to ′表示无限            
    ''' From ′表示无限
    ''' dd-mm-yyyy ［范围］ O
    ''' 用于查询指定时间段内的车辆
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("expire_date")> Public Property ExpireDate As String
        Get
            Return _ExpireDate
        End Get
        Set(value As String)
            _ExpireDate = value
        End Set
    End Property

    ''' <summary>
    ''' A string rather than a Boolean, so the exact word the caller sets, such as "yes" or "no", is
    ''' what is sent; nothing maps True or False to those words.
    ''' </summary>
    Private _GetCSVFile As String
    ''' <summary>
    ''' 标记是否获取CSV文件（默认为无） M
    ''' no or 无：不获取csv文件 
    ''' yes or 有：获取文件
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("get_csvfile")> Public Property GetCSVFile As String
        Get
            Return _GetCSVFile
        End Get
        Set(value As String)
            _GetCSVFile = value
        End Set
    End Property

End Class

#Region "车牌安全辅助规则"
''' <summary>
''' Body for adding or changing a plate record. Its owner, country, issuing entity, group and expiry
''' fields use the same JSON keys as the query body, so a value taken from one can be assigned to
''' the other without renaming.
''' </summary>
Public Class SetLicensePlateRequest
    Inherits BaseRequest

    Private _LicensePlateNumber As String
    ''' <summary>
    ''' 车牌号
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("license_plate_number")> Public Property LicensePlateNumber As String
        Get
            Return _LicensePlateNumber
        End Get
        Set(value As String)
            _LicensePlateNumber = value
        End Set
    End Property

    Private _Country As String
    ''' <summary>
    ''' 国家 O
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("country")> Public Property Country As String
        Get
            Return _Country
        End Get
        Set(value As String)
            _Country = value
        End Set
    End Property

    Private _IssuingEntity As String
    ''' <summary>
    ''' 发牌机关 O
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("issuing_entity")> Public Property IssuingEntity As String
        Get
            Return _IssuingEntity
        End Get
        Set(value As String)
            _IssuingEntity = value
        End Set
    End Property

    Private _OwnerFirstName As String
    ''' <summary>
    ''' 车主名字 O
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("owner_first_name")> Public Property OwnerFirstName As String
        Get
            Return _OwnerFirstName
        End Get
        Set(value As String)
            _OwnerFirstName = value
        End Set
    End Property

    Private _OwnerLastName As String
    ''' <summary>
    ''' 车主姓氏 O
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("owner_last_name")> Public Property OwnerLastName As String
        Get
            Return _OwnerLastName
        End Get
        Set(value As String)
            _OwnerLastName = value
        End Set
    End Property

    Private _GroupName As String
    ''' <summary>
    ''' 分组名称 O
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("group_name")> Public Property GroupName As String
        Get
            Return _GroupName
        End Get
        Set(value As String)
            _GroupName = value
        End Set
    End Property

    Private _ExpireDate As String
    ''' <summary>
    ''' 日期版布控 O
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("expire_date")> Public Property ExpireDate As String
        Get
            Return _ExpireDate
        End Get
        Set(value As String)
            _ExpireDate = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a string, so the numeric codes in the summary are sent as text such as "3", not as
    ''' JSON numbers.
    ''' </summary>
    Private _DeleteType As String
    ''' <summary>
    ''' 3: 单次，2: 多次（删除车辆信息时使用）
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("delete_type")> Public Property DeleteType As String
        Get
            Return _DeleteType
        End Get
        Set(value As String)
            _DeleteType = value
        End Set
    End Property

    ''' <summary>
    ''' The whole encoded picture is held as one string and written inline into the JSON body, so
    ''' the body grows with the image size.
    ''' </summary>
    Private _Image As String
    ''' <summary>
    ''' 车辆图片（Base64编码字符串）
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("image")> Public Property Image As String
        Get
            Return _Image
        End Get
        Set(value As String)
            _Image = value
        End Set
    End Property

    Private _Remarks As String
    ''' <summary>
    ''' 备注 0
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("remarks")> Public Property Remarks As String
        Get
            Return _Remarks
        End Get
        Set(value As String)
            _Remarks = value
        End Set
    End Property

    ''' <summary>
    ''' Only a path string is held; this class neither opens nor checks the file, it just passes the
    ''' path on.
    ''' </summary>
    Private _LicensePlateCSVFile As String
    ''' <summary>
    ''' 导入CSV文件路径 O
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("license_plate_csvfile")> Public Property LicensePlateCSVFile As String
        Get
            Return _LicensePlateCSVFile
        End Get
        Set(value As String)
            _LicensePlateCSVFile = value
        End Set
    End Property

End Class
#End Region

''' <summary>
''' Has no base class, so its JSON holds only the three keys below.
''' </summary>
Public Class SectionLPRGetRequest

    ''' <summary>
    ''' Type codes are strings, so "1" or "2" is sent as text; an empty or Nothing value is passed
    ''' through untouched.
    ''' </summary>
    Private _MatchingType As String
    ''' <summary>
    ''' 布控类型 （可空 默认查当前所有布控类型 布控类型：1：白名单，2：黑名单）
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("matching_type")> Public Property MatchingType As String
        Get
            Return _MatchingType
        End Get
        Set(value As String)
            _MatchingType = value
        End Set
    End Property

    ''' <summary>
    ''' Serialized as a JSON array of id strings; an empty list is written as an empty array, which
    ''' is not the same JSON as leaving the property Nothing.
    ''' </summary>
    Private _MatchingListId As List(Of String)
    ''' <summary>
    ''' 布控库id (可为空 为空时默认查询所有布控库)  
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("matching_list_id")> Public Property MatchingListId As List(Of String)
        Get
            Return _MatchingListId
        End Get
        Set(value As List(Of String))
            _MatchingListId = value
        End Set
    End Property

    ''' <summary>
    ''' Same string flag and key as in the plate query, so it is set the same way.
    ''' </summary>
    Private _GetCSVFile As String
    ''' <summary>
    ''' 标记是否获取CSV文件（默认为无） M
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("get_csvfile")> Public Property GetCSVFile As String
        Get
            Return _GetCSVFile
        End Get
        Set(value As String)
            _GetCSVFile = value
        End Set
    End Property

End Class

''' <summary>
''' Adds only the group_name key to what SectionSetRequest already serializes.
''' </summary>
Public Class LPRGroupSetRequest
    Inherits SectionSetRequest

    Private _GroupName As String
    ''' <summary>
    ''' 组名称
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <JsonProperty("group_name")> Public Property GroupName As String
        Get
            Return _GroupName
        End Get
        Set(value As String)
            _GroupName = value
        End Set
    End Property
End Class
