using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using Xunit;

namespace MilaTia.PayPal.Tests
{
    /// <summary>
    /// PayPal's notifications posted to the example shop's notification page (stubs/start-shop.sh serves it;
    /// .ci/run starts it before the tests), whose ResponderControl asks the PayPal stand-in to verify them.
    /// Each uses an order number of its own that the shop does not hold, so a verified payment reaches
    /// OrderProcessingControl.ProcessOrder and is not marked paid.
    /// </summary>
    public class ResponderControlTests
    {
        const string Shop = "http://127.0.0.1:8640/", PayPal = "http://127.0.0.1:8642/";
        static readonly HttpClient client = new HttpClient { Timeout = TimeSpan.FromSeconds(90) };
        readonly string order = "P1" + Guid.NewGuid().ToString("N").Substring(0, 12);
        Dictionary<string, string> fields;

        /// <summary>Posts a notification whose values hold a space, an &amp; and a non-ASCII letter; the page must answer 200.</summary>
        string Notify(string answer, string status, string paymentStatus)
        {
            if (answer != null)
                client.PostAsync(PayPal + "stand-in/answer?item_number=" + order + "&status=" + status, new StringContent(answer)).Result.EnsureSuccessStatusCode();
            fields = new Dictionary<string, string> {
                ["item_number"] = order, ["payment_date"] = "10:00:00 Dec 15, 2026 PST", ["item_name"] = "Tom & Jerry", ["first_name"] = "Jos\u00e9",
                ["mc_gross"] = "12.50", ["receiver_email"] = "sales@shop.test", ["payment_status"] = paymentStatus };
            return client.PostAsync(Shop + "Notify.aspx", new FormUrlEncodedContent(fields)).Result.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result;
        }

        [Theory]
        [InlineData("VERIFIED", "200", "Completed", "<span id=\"Result\">Order {0} not marked paid.</span>")]
        [InlineData("VERIFIED", "200", "Pending", "<span id=\"Result\"></span>")]
        [InlineData(null, "200", "Completed", "<span id=\"Result\">Payment for order {0} not verified: INVALID</span>")]
        [InlineData("DECLINED", "200", "Completed", "<span id=\"Result\">Payment for order {0} not verified: DECLINED</span>")]
        [InlineData("VERIFIED", "202", "Completed", "<span id=\"Result\">PayPal answered HTTP 202 for order {0}</span>")]
        [InlineData("VERIFIED", "500", "Completed", "<span id=\"Result\">PayPal answered HTTP 500 for order {0}</span>")]
        public void RaisesPaymentVerified_OnlyForVerifiedAndCompleted_PaymentError_OrHttpError(string answer, string status, string paymentStatus, string shown)
        {
            Assert.Contains(string.Format(shown, order), Notify(answer, status, paymentStatus));
        }

        [Fact]
        public void PostsTheNotificationBackToPayPalUrl_ForValidation()
        {
            Notify(null, "200", "Completed");
            var asked = client.GetStringAsync(PayPal + "stand-in/last?item_number=" + order).Result;
            Assert.Equal(fields.Select(field => field.Key + "=" + field.Value).Concat(new[] { "cmd=_notify-validate" }), asked.Split('&').Select(WebUtility.UrlDecode));
        }
    }
}
