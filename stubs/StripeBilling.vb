' Stand-in for Stripe's billing service (the servers behind Stripe.net), which no run here may reach: every request is
' answered as unpaid, with Stripe's "resource_missing" error (no such invoice item, subscription or price), so a licence
' key never checks out and no activation is recorded. Install puts it in place of the network client for the key the
' licensing code sets, so that setting the key again keeps it.
Imports System.Net
Imports System.Threading
Imports System.Threading.Tasks

Namespace StripeBilling
    Public Class Unpaid
        Implements Stripe.IHttpClient

        ''' <summary>Puts the unpaid billing in place for the key the loaded licensing library (Licensing3) sets.</summary>
        Public Shared Sub Install()
            Dim settings = AppDomain.CurrentDomain.GetAssemblies().Select(Function(a) a.GetType("Licensing3.StripeSettings")).FirstOrDefault(Function(t) t IsNot Nothing)
            Dim apiKey = CStr(settings?.GetProperty("ApiKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
            Stripe.StripeConfiguration.ApiKey = apiKey
            Stripe.StripeConfiguration.StripeClient = New Stripe.StripeClient(If(apiKey, "sk_unpaid"), httpClient:=New Unpaid())
        End Sub

        Public Function MakeRequestAsync(request As Stripe.StripeRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of Stripe.StripeResponse) Implements Stripe.IHttpClient.MakeRequestAsync
            Dim body = "{""error"":{""type"":""invalid_request_error"",""code"":""resource_missing"",""message"":""No such object: " &
                       request.Uri.AbsolutePath & " (not paid)""}}"
            Return Task.FromResult(New Stripe.StripeResponse(HttpStatusCode.NotFound, New Http.HttpResponseMessage().Headers, body))
        End Function

        Public Function MakeStreamingRequestAsync(request As Stripe.StripeRequest, Optional cancellationToken As CancellationToken = Nothing) As Task(Of Stripe.StripeStreamedResponse) Implements Stripe.IHttpClient.MakeStreamingRequestAsync
            Return Task.FromException(Of Stripe.StripeStreamedResponse)(New Stripe.StripeException("Not paid"))
        End Function
    End Class
End Namespace
