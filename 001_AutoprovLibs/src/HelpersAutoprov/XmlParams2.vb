Namespace HelpersAutoprov
Public Class XmlParams2
  ''' возвращает значение указанного параметра из результирующего набора параметров xml 
  Public Shared Function getParamValue(paramName As String) As String
    Dim s As String = ""
    Dim err As String = ""
    Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, err)

    ' проверяем наличие в наборе таблицы параметров
    If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_param") Then
      Dim drs As DataRow() = ds.Tables("xwcg_param").Select("enabled=1 AND value>''")
      For Each dr As DataRow In drs
        ' Values hold "name=value" text and the match is a case-insensitive prefix, so "port" also
        ' matches "portrange=..." and the first enabled row found wins.
        If CStr(dr("value")).ToLower.StartsWith(paramName.ToLower) Then
          s = CStr(dr("value"))
          Exit For
        End If
      Next
    End If

    'отрезаем имя параметра до знака "="
    If s > "" AndAlso s.IndexOf("=") > -1 Then
      ' Only the first "=" splits, so "a=b=c" gives "b=c". If nothing matched, an empty string is
      ' returned.
      s = s.Substring(s.IndexOf("=") + 1)
    End If

    Return s
  End Function

  Public Shared Function getRadios(ByRef err As String) As DataTable
    Dim dt As DataTable = Nothing
    Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, err)

    ' проверяем наличие в наборе таблицы параметров xwcg_baseparams_radiobox
    If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_baseparams_radiobox") Then
      dt = ds.Tables("xwcg_baseparams_radiobox")
    End If

    Return dt
  End Function

  ''' возвращает таблицу групп параметров res.xml (в т.ч. <defaults>)
  ''' creatXmlIfNotFound - при отсутствии res.xml сгенерировать файл
  Public Shared Function getGroups(creatXmlIfNotFound As Boolean, ByRef err As String) As DataTable
    Dim dt As DataTable = Nothing
    Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(creatXmlIfNotFound, err)

    ' проверяем наличие в наборе таблицы групп xwcg_group
    If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_group") Then
      dt = ds.Tables("xwcg_group")
    End If

    If dt IsNot Nothing Then

      'вовращаем 1 или 0 даже при отсутствии атрибута (старые res.xml)
      If Not dt.Columns.Contains("isBrand") Then
        dt.Columns.Add(New DataColumn("isBrand", GetType(String)))
      End If
      Dim r As DataRow
      For Each r In dt.Rows
        Try
          ' Because Or evaluates both sides, a null in a column added for older files throws here,
          ' and the Catch turns it into "0".
          If r("isBrand") = "1" Or CStr(r("isBrand")).ToLower() = "true" Then
            r("isBrand") = "1"
          Else
            r("isBrand") = "0"
          End If
        Catch
          r("isBrand") = "0"
        End Try
      Next

    End If

    Return dt
  End Function

  ''' возвращает таблицу параметров указанного id группы res.xml
  Public Shared Function getGroupParams(groupId As String) As DataTable
    ' Nothing is returned when the group table is missing or the parameter table is missing.
    getGroupParams = Nothing

    Dim dt As DataTable = Nothing
    Dim err As String = ""
    Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, err)

    ' проверяем наличие в наборе таблицы параметров xwcg_param
    If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_param") Then
      dt = ds.Tables("xwcg_param")
    End If

    err = ""
    Dim groups As DataTable = getGroups(False, err)
    Dim dtClear As DataTable = Nothing
    If groups IsNot Nothing Then

      'ищем индекс нужной группы
      Dim grId As Integer = -1
      Dim grCnt As Integer = groups.Rows.Count
      For i As Integer = 0 To grCnt - 1
        If groups.Rows(i)("groupId") = groupId Then
          grId = i
          Exit For
        End If
      Next

      'выгребаем из таблицы параметров строки, которые принадлежат нужной группе
      If dt IsNot Nothing Then
        dtClear = dt.Clone()
        ' The group's row position is used as xwcg_group_Id, so this relies on group ids matching
        ' row order. An unknown groupId gives -1, which matches no row and yields an empty table.
        Dim dt_params As DataRow() = dt.Select(String.Format("xwcg_group_Id={0} AND enabled=1", grId))
        For Each dr As DataRow In dt_params
          dtClear.ImportRow(dr)
        Next

        'Чтобы не ошибся код - добавляем стандартые колонки
        Dim nc As String() = {"enabled", "type", "value", "label", "xwcg_list"}
        For Each c As String In nc
          If Not dtClear.Columns.Contains(c) Then
            Try
              dtClear.Columns.Add(New DataColumn(c, GetType(String)))
            Catch ex As Exception
            End Try
          End If
        Next
      End If

    End If

    Return dtClear
  End Function

  ''' возвращает таблицу аудиокодеков
  Public Shared Function getAudioCodecs() As DataTable
    Dim dt As DataTable = Nothing

    Dim err As String = ""
    Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, err)

    ' проверяем наличие в наборе таблицы xwcg_codec
    If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_codec") Then
      Dim ds_codecs = ds.Tables("xwcg_codec")
      dt = ds_codecs.Clone

      'запоминаем строчки только включенных групп параметров и сортируем по колонке position в xml
      Dim dr_codecs As DataRow() = ds_codecs.Select("enabled=1", "position ASC")
      For Each dr As DataRow In dr_codecs
        dt.ImportRow(dr)
      Next

    End If

    Return dt
  End Function
  ''' возвращает таблицу видеокодеков
  Public Shared Function getVideoCodecs() As DataTable
    Dim dt As DataTable = Nothing

    Dim err As String = ""
    Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, err)

    ' проверяем наличие в наборе таблицы xwcg_video_codec
    If ds IsNot Nothing AndAlso ds.Tables.Contains("xwcg_video_codec") Then
      Dim ds_codecs = ds.Tables("xwcg_video_codec")
      dt = ds_codecs.Clone

      'запоминаем строчки только включенных групп параметров и сортируем по колонке position в xml
      Dim dr_codecs As DataRow() = ds_codecs.Select("enabled=1", "position ASC")
      For Each dr As DataRow In dr_codecs
        dt.ImportRow(dr)
      Next

    End If

    Return dt
  End Function

  ''' возвращает таблицу содержащую списки полей из res.xml с заданными курсором
  ' генерируется таблица с колонками list_item, в колонке xwcg_list_Id - имя списка
  Public Shared Function getLists() As DataTable
    Dim dtNew As DataTable = Nothing

    Dim err As String = ""
    Dim ds As DataSet = XmlParamsReader.ReadTemplateXml(False, err)

    ' проверяем наличие в наборе таблиц xwcg_list и list_item
    If ds IsNot Nothing AndAlso (ds.Tables.Contains("xwcg_list") And ds.Tables.Contains("list_item")) Then
      Dim listsKeyIDs As New ArrayList()
      Dim listNames_ds As DataTable = ds.Tables("xwcg_list")
      For Each dr As DataRow In listNames_ds.Rows
        listsKeyIDs.Add(New String() {CStr(dr("xwcg_list_Id")), dr("name").ToString()})
      Next

      'проходим по таблице list_item и добавляем свойство "name" сравнивая колонку ключа с таблицей list_name
      ' ПРИМЕР:
      '<xwcg_list xwcg_list_Id="1">rtp</xwcg_list>
      '<list_item xwcg_list_Id="1" id="1" key="RTP" value="0" position="0" />
      '<list_item xwcg_list_Id="1" id="2" key="UDPTL" value="0" position="1" />
      '<xwcg_list xwcg_list_Id="2" name="protocol">protocol</xwcg_list>
      '<list_item xwcg_list_Id="2" id="0" key="AUTO" value="0" position="0" />
      '<list_item xwcg_list_Id="2" id="1" key="T1/E1" value="0" position="1" />
      '<list_item xwcg_list_Id="2" id="2" key="T2/E2" value="0" position="2" />
      Dim listItems_ds As DataTable = ds.Tables("list_item")
      dtNew = listItems_ds.Clone
      ' колонка xwcg_list_Id будет хранить имя списка как строку
      dtNew.Columns("xwcg_list_Id").DataType = GetType(String)
      For Each dr As DataRow In listItems_ds.Rows
        ' ищем поле name в массиве listsKeyIDs по соответствию ключей
        Dim listNodeName As String = ""
        ' There is no Exit For, so if two lists share an id the last one wins. An unknown id
        ' leaves the name empty.
        For Each sta As String() In listsKeyIDs
          If sta(0) = dr("xwcg_list_Id") Then
            listNodeName = sta(1)
          End If
        Next

        ' ставим полю xwcg_list_Id имя списка
        dtNew.ImportRow(dr)
        ' ImportRow appends at the end, so the last row is the one just imported.
        dtNew.Rows(dtNew.Rows.Count - 1)("xwcg_list_Id") = listNodeName
      Next

    End If

    Return dtNew
  End Function

  ''' объединяет строку с параметрами origParams со строкой params, заменяя параметры, 
  Public Shared Function overwriteParams(origParams As String, newParams As String) As Text.StringBuilder
    '' читаем по строкам (в unix - \n, в windows - \r\n, в сыром виде слэши кодируются, по этому подставляем стандартный разделитель на лету)
    '' делаем массив из string
    Dim ParamsSeparator As String = Environment.NewLine
    ' Input lines must be separated by Environment.NewLine; lines without "=" are dropped.
    Dim originalParamsList As ArrayList = paramsToArrayList(origParams, ParamsSeparator)
    Dim replacementParamsList As ArrayList = paramsToArrayList(newParams, ParamsSeparator)

    '' каждый элемент массива проверяем в цикле с кейсами что он есть в качестве ключа в arraylist меняем его на переданное значение и переходим дальше
    Dim usedKeys As New ArrayList()
    For Each s As String() In originalParamsList
      For Each replacingPair As String() In replacementParamsList
        If s(0) = replacingPair(0) Then
          ' The arrays are shared with originalParamsList, so this updates it in place. Every
          ' duplicate key in the original gets the value too.
          s(1) = replacingPair(1)
          usedKeys.Add(replacingPair(0))
        End If
      Next
    Next

    '' дописываем вновь пришедшие параметры
    For Each param As String() In replacementParamsList
      If Not usedKeys.Contains(param(0)) Then
        originalParamsList.Add(param)
      End If
    Next

    '' собираем значения массива в строку
    Dim result As New Text.StringBuilder()
    ' For example, "a=1", "b=2" merged with "b=3", "c=4" gives "a=1", "b=3", "c=4", each followed
    ' by the separator, including the last.
    For Each param As String() In originalParamsList
      result.AppendFormat("{0}={1}{2}", param(0), param(1), ParamsSeparator)
    Next

    Return result
  End Function

  ''' Преобразует строку paramStr в arraylist из парных строковых значений типа массив String[], которые были разделены парой символов paramsSeparator
  Private Shared Function paramsToArrayList(params As String, paramsSeparator As String) As ArrayList
    Dim parsedParams As New ArrayList()

    Dim rows As String() = Split(params, paramsSeparator)
    For Each row As String In rows
      If row > "" AndAlso row.IndexOf("=") > -1 Then
        Dim key As String = Left(row, row.IndexOf("="))
        ' The value is everything after the first "=", so "x=a=b" gives key "x" and value "a=b". A
        ' row starting with "=" gives an empty key.
        Dim val As String = Right(row, row.Length - key.Length - 1)
        parsedParams.Add(New String() {key, val})
      End If
    Next

    Return parsedParams
  End Function

End Class
End Namespace
