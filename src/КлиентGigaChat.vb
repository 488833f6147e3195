Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers

''' <summary>Одно сообщение в диалоге с GigaChat.</summary>
Public Structure СообщениеЧата
	''' <summary>Роль автора: "user" — пользователь, "assistant" — ответ GigaChat.</summary>
	Public Роль As String
	''' <summary>Текст сообщения.</summary>
	Public Текст As String

	Public Sub New(рольСообщения As String, текстСообщения As String)
		Роль = рольСообщения
		Текст = текстСообщения
	End Sub
End Structure

''' <summary>
'''    Клиент API GigaChat. Двухшаговый протокол: сначала обмен ключа авторизации на
'''    временный bearer-токен по адресу oauth, затем запрос ответа модели на адрес
'''    completions с этим токеном.
'''    Ключ авторизации хранится в настройках в виде строки, уже закодированной в base64.
''' </summary>
Public Class КлиентGigaChat
	Private Const АдресТокена As String = "https://ngw.devices.sberbank.ru:9443/api/v2/oauth"
	Private Const АдресЧата As String = "https://gigachat.devices.sberbank.ru/api/v1/chat/completions"
	Private Const ИмяМодели As String = "GigaChat"
	' тип доступа по умолчанию, если в настройках он не задан
	Friend Const ScopeПоУмолчанию As String = "GIGACHAT_API_PERS"
	Private Const СистемныйПромпт As String = "Ты — ассистент бухгалтера, встроенный в клиент учётной системы «Финансы без проблем». Отвечай кратко, по-русски, по существу вопроса."
	Friend Const МаксСообщенийВЗапросе As Integer = 20
	Friend Const МаксЗнаковВЗапросе As Integer = 8000

	' при ошибке проверки сертификата доверяем лишь узлам Сбера
	Private Shared ReadOnly _обработчик As New HttpClientHandler With { _
			.ServerCertificateCustomValidationCallback = AddressOf ПроверитьСертификат}
	Private Shared ReadOnly _http As New HttpClient(_обработчик) With {.Timeout = TimeSpan.FromSeconds(60)}
	Private Shared _токен As String
	Private Shared _токенДействителенДо As Date = Date.MinValue
	Private Shared ReadOnly _замокТокена As New Object()

	''' <summary>
	'''    Проверка серверного сертификата: без ошибок — принимается, при ошибках
	'''    принимается лишь для узлов Сбера.
	''' </summary>
	Private Shared Function ПроверитьСертификат(запрос As HttpRequestMessage,
			сертификат As System.Security.Cryptography.X509Certificates.X509Certificate2,
			цепочка As System.Security.Cryptography.X509Certificates.X509Chain,
			ошибки As System.Net.Security.SslPolicyErrors) As Boolean
		If ошибки = System.Net.Security.SslPolicyErrors.None Then Return True
		Dim узел As String = If(запрос?.RequestUri?.Host, "")
		Return узел.EndsWith("devices.sberbank.ru", StringComparison.OrdinalIgnoreCase) OrElse
			узел.EndsWith("giga.chat", StringComparison.OrdinalIgnoreCase)
	End Function

	''' <summary>Задан ли ключ авторизации в настройках приложения.</summary>
	Public Shared ReadOnly Property КлючНастроен As Boolean
		Get
			Return Not String.IsNullOrWhiteSpace(My.Settings.GigaChatКлючАвторизации)
		End Get
	End Property

	' тип доступа (scope) передаётся только при получении токена, не в запросе к модели
	Private Shared Function ПолучитьТокен() As String
		SyncLock _замокТокена
			If _токен IsNot Nothing AndAlso Date.UtcNow < _токенДействителенДо Then Return _токен
			Dim авторизация = My.Settings.GigaChatКлючАвторизации
			If String.IsNullOrWhiteSpace(авторизация) Then _
					Throw New InvalidOperationException("Доступ к GigaChat не настроен: не задан ключ авторизации. Нажмите «Настроить доступ…» в окне чата — там написано, где Сбер выдаёт ключ (бесплатно, каждому пользователю свой).")
			Dim scope = My.Settings.GigaChatScope
			If String.IsNullOrWhiteSpace(scope) Then scope = ScopeПоУмолчанию
			Using rq As New HttpRequestMessage(HttpMethod.Post, АдресТокена)
					rq.Headers.TryAddWithoutValidation("Authorization",
							"Basic " & авторизация.Trim())
					rq.Headers.TryAddWithoutValidation("RqUID", Guid.NewGuid().ToString())
					rq.Headers.TryAddWithoutValidation("Accept", "application/json")
					rq.Content = New FormUrlEncodedContent(New List(Of KeyValuePair(Of String, String)) From { _
						New KeyValuePair(Of String, String)("scope", scope)})
				Using resp = _http.SendAsync(rq).GetAwaiter().GetResult()
					Dim тело = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
					If Not resp.IsSuccessStatusCode Then Throw New Exception("GigaChat не выдал токен (код " & _
							CInt(resp.StatusCode) & "). " & ЧтоПроверить(CInt(resp.StatusCode), scope) & _
							" Ответ сервера: " & Сократить(тело))
					Dim js As New Web.Script.Serialization.JavaScriptSerializer()
					Dim ответ As Dictionary(Of String, Object) = js.DeserializeObject(тело)
					_токен = Convert.ToString(ответ("access_token"))
					' токен кэшируется на 28 минут, чтобы не запрашивать его перед каждым вопросом
					_токенДействителенДо = Date.UtcNow.AddMinutes(28)
					Return _токен
				End Using
			End Using
		End SyncLock
	End Function

	''' <summary>
	'''    Отбор сообщений истории для запроса: с конца, не более МаксСообщенийВЗапросе
	'''    сообщений и МаксЗнаковВЗапросе знаков (последнее сообщение берётся всегда).
	'''    Возвращает сообщения в хронологическом порядке.
	''' </summary>
	Friend Shared Function ОтобратьДляЗапроса(история As List(Of СообщениеЧата)) As List(Of СообщениеЧата)
		Dim итог As New List(Of СообщениеЧата)
		If история Is Nothing OrElse история.Count = 0 Then Return итог
		Dim знаков = 0
		For i As Integer = история.Count - 1 To 0 Step -1
			Dim длина = If(история(i).Текст, "").Length
			If итог.Count > 0 AndAlso (итог.Count >= МаксСообщенийВЗапросе OrElse _
					знаков + длина > МаксЗнаковВЗапросе) Then Exit For
			итог.Add(история(i))
			знаков += длина
		Next
		итог.Reverse()
		' запрос должен начинаться с сообщения пользователя — отбрасываем ведущие ответы
		While итог.Count > 1 AndAlso Not String.Equals(итог(0).Роль, "user")
			итог.RemoveAt(0)
		End While
		Return итог
	End Function

	''' <summary>
	'''    Отправляет историю диалога в GigaChat и возвращает текст ответа.
	'''    Выполняется синхронно.
	''' </summary>
	Public Shared Function ЗадатьВопрос(история As List(Of СообщениеЧата)) As String
		Dim токен = ПолучитьТокен()
		Dim сообщения As New List(Of Object)
		сообщения.Add(New Dictionary(Of String, Object) From {{"role", "system"}, { _
			"content", СистемныйПромпт}})
		For Each п In ОтобратьДляЗапроса(история)
			сообщения.Add(New Dictionary(Of String, Object) From {{"role", п.Роль}, {"content", п.Текст}})
		Next

		Dim запрос As New Dictionary(Of String, Object) From { _
			{"model", ИмяМодели}, {"messages", сообщения}, {"temperature", 0.7}}

		Dim сериализатор As New Web.Script.Serialization.JavaScriptSerializer With { _
				.MaxJsonLength = 8388608}
		Using rq As New HttpRequestMessage(HttpMethod.Post, АдресЧата)
				rq.Headers.Authorization = New AuthenticationHeaderValue("Bearer", токен)
				rq.Headers.TryAddWithoutValidation("Accept", "application/json")
				rq.Content = New StringContent(сериализатор.Serialize(запрос), Text.Encoding.UTF8, "application/json")
			Using resp = _http.SendAsync(rq).GetAwaiter().GetResult()
				Dim тело = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
				If Not resp.IsSuccessStatusCode Then Throw New Exception("GigaChat вернул ошибку (код " & _
						CInt(resp.StatusCode) & "): " & Сократить(тело))
				Return РазобратьОтвет(тело)
			End Using
		End Using
	End Function

	' разбор ответа с понятной ошибкой на каждом шаге
	Friend Shared Function РазобратьОтвет(тело As String) As String
		Dim js As New Web.Script.Serialization.JavaScriptSerializer With { _
				.MaxJsonLength = 8388608}
		Dim ответ As Dictionary(Of String, Object) = TryCast(js.DeserializeObject(тело), Dictionary(Of String, Object))
		If ответ Is Nothing OrElse Not ответ.ContainsKey("choices") Then _
				Throw New Exception("GigaChat вернул ответ без поля choices: " & Сократить(тело))
		Dim варианты As IList = TryCast(ответ("choices"), IList)
		If варианты Is Nothing OrElse варианты.Count = 0 Then _
				Throw New Exception("GigaChat вернул пустой список ответов: " & Сократить(тело))
		Dim первый As Dictionary(Of String, Object) = TryCast(варианты(0), Dictionary(Of String, Object))
		If первый Is Nothing OrElse Not первый.ContainsKey("message") Then _
				Throw New Exception("GigaChat вернул вариант без сообщения: " & Сократить(тело))
		Dim сообщение As Dictionary(Of String, Object) = TryCast(первый("message"), Dictionary(Of String, Object))
		If сообщение Is Nothing OrElse Not сообщение.ContainsKey("content") Then _
				Throw New Exception("GigaChat вернул сообщение без текста: " & Сократить(тело))
		Return Convert.ToString(сообщение("content"))
	End Function

	''' <summary>
	'''    Подсказка пользователю по коду ошибки при получении токена.
	''' </summary>
	Friend Shared Function ЧтоПроверить(код As Integer, scope As String) As String
		Select Case код
			Case CInt(HttpStatusCode.Unauthorized), CInt(HttpStatusCode.Forbidden)
				Return "Проверьте в окне «Настроить доступ…»: ключ скопирован целиком и тип " & _
						"доступа (сейчас «" & scope & "») совпадает с тем, на кого оформлен доступ в " & _
						"личном кабинете."
			Case 402, 429
				Return "Похоже, исчерпан бесплатный объём или превышена частота запросов — " & _
						"остаток токенов виден в личном кабинете developers.sber.ru."
			Case Else
				Return "Проверьте ключ авторизации в окне «Настроить доступ…»."
		End Select
	End Function

	Private Shared Function Сократить(текст As String) As String
		If текст Is Nothing Then Return ""
		Return If(текст.Length > 300, текст.Substring(0, 300) & "…", текст)
	End Function

End Class
