' Stand-in for Stripe's billing service (the servers behind Stripe.net), which no run here may reach: every request is
' answered as unpaid, with Stripe's "resource_missing" error (no such invoice item, subscription or price), so a licence
' key never checks out and no activation is recorded. Install puts it in place of the network client for the key the
' licensing code sets, so that setting the key again keeps it. Only a test's own call (PaidInvoiceItem) makes it hold a
' paid invoice item, with its price and product, until the next Install: those it answers from what it holds, and a
' POST updates their metadata as Stripe does (an empty value removes the key).
Imports System.Net
Imports System.Threading
Imports System.Threading.Tasks
Imports Newtonsoft.Json.Linq

Namespace StripeBilling
    Public Class Unpaid
        Implements Stripe.IHttpClient

        ' The paid objects by their path ("/v1/invoiceitems/ii_…"); none until a test's own call.
        Private Shared ReadOnly Held As New Dictionary(Of String, JObject)

        ''' <summary>
        ''' A test's own call: until the next Install, the invoice item is paid for a product of that name, with that
        ''' metadata (a lifetime key's slots, e.g. "#1" = "empty").
        ''' </summary>
        Public Shared Sub PaidInvoiceItem(id As String, productName As String, metadata As IDictionary(Of String, String))
            Held("/v1/products/prod_" & id) = New JObject From {{"id", "prod_" & id}, {"object", "product"}, {"name", productName}}
            Held("/v1/prices/price_" & id) = New JObject From {{"id", "price_" & id}, {"object", "price"}, {"product", "prod_" & id}}
            Held("/v1/invoiceitems/" & id) = New JObject From {{"id", id}, {"object", "invoiceitem"}, {"metadata", JObject.FromObject(metadata)},
                {"pricing", New JObject From {{"type", "price_details"}, {"price_details", New JObject From {{"price", "price_" & id}, {"product", "prod_" & id}}}}}}
        End Sub

        ''' <summary>The metadata the billing holds for a paid invoice item now.</summary>
        Public Shared Function Metadata(id As String) As Dictionary(Of String, String)
            Return Held("/v1/invoiceitems/" & id)("metadata").ToObject(Of Dictionary(Of String, String))()
        End Function

        ''' <summary>Puts the unpaid billing in place for the key the loaded licensing library (Licensing3) sets.</summary>
        Public Shared Sub Install()
            Dim settings = AppDomain.CurrentDomain.GetAssemblies().Select(Function(a) a.GetType("Licensing3.StripeSettings")).FirstOrDefault(Function(t) t IsNot Nothing)
            Dim apiKey = CStr(settings?.GetProperty("ApiKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
            Stripe.StripeConfiguration.ApiKey = apiKey
            Held.Clear()
            Stripe.StripeConfiguration.StripeClient = New Stripe.StripeClient(If(apiKey, "sk_unpaid"), httpClient:=New Unpaid())
        End Sub

        Public Function MakeRequestAsync(request As Stripe.StripeRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of Stripe.StripeResponse) Implements Stripe.IHttpClient.MakeRequestAsync
            Dim paid As JObject = Nothing
            If Held.TryGetValue(request.Uri.AbsolutePath, paid) Then
                If request.Method = Http.HttpMethod.Post Then
                    Dim metadata = DirectCast(paid("metadata"), JObject)
                    For Each field In request.Content.ReadAsStringAsync().Result.Split("&"c).Select(Function(f) f.Split("="c).Select(Function(part) Uri.UnescapeDataString(part.Replace("+", " "))).ToArray())
                        If Not field(0).StartsWith("metadata[") Then Continue For
                        Dim key = field(0).Substring(9, field(0).Length - 10)
                        If field(1) = "" Then metadata.Remove(key) Else metadata(key) = field(1)
                    Next
                End If
                Return Task.FromResult(New Stripe.StripeResponse(HttpStatusCode.OK, New Http.HttpResponseMessage().Headers, paid.ToString()))
            End If
            Dim body = "{""error"":{""type"":""invalid_request_error"",""code"":""resource_missing"",""message"":""No such object: " &
                       request.Uri.AbsolutePath & " (not paid)""}}"
            Return Task.FromResult(New Stripe.StripeResponse(HttpStatusCode.NotFound, New Http.HttpResponseMessage().Headers, body))
        End Function

        Public Function MakeStreamingRequestAsync(request As Stripe.StripeRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of Stripe.StripeStreamedResponse) Implements Stripe.IHttpClient.MakeStreamingRequestAsync
            Return Task.FromException(Of Stripe.StripeStreamedResponse)(New Stripe.StripeException("Not paid"))
        End Function
    End Class
End Namespace
