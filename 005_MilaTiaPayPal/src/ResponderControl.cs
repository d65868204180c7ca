/*
 * Checks a payment notification posted to the page with the payment service as the page
 * initializes. It does this by posting every received form field back, with the validation command
 * added, and reading the reply. A 200 reply reading "VERIFIED" raises PaymentVerified, but only
 * when payment_status is "Completed" in any letter case. Any other 200 reply raises PaymentError,
 * and any other HTTP status raises HttpError. The control draws nothing at runtime and shows only
 * a label in the designer.
 */
using System;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Permissions;
using System.Web;
using System.Web.Configuration;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace MilaTia.PayPal
{
	[AspNetHostingPermission(SecurityAction.Demand, Level = AspNetHostingPermissionLevel.Minimal), AspNetHostingPermission(SecurityAction.InheritanceDemand, Level = AspNetHostingPermissionLevel.Minimal), ToolboxData("<{0}:ResponderControl runat=\"server\"> </{0}:ResponderControl>"), CLSCompliant(true)]
	public sealed class ResponderControl : CompositeControl
	{
		public new int Width
		{
			get
			{
				// Math.Round rounds halves to even, so 2.5 gives 2, and the checked cast throws
				// OverflowException outside the int range.
				return checked((int)Math.Round(base.Width.Value));
			}
		}
		
		public new int Height
		{
			get
			{
				return checked((int)Math.Round(base.Height.Value));
			}
		}
		
		public event PaymentVerifiedEventHandler PaymentVerified;
		
		public delegate void PaymentVerifiedEventHandler(string orderNumber, float value, string emailAddress, NameValueCollection payPalData);
		
		public event PaymentErrorEventHandler PaymentError;
		
		public delegate void PaymentErrorEventHandler(string orderNumber, string payPalResponse);
		
		public event HttpErrorEventHandler HttpError;
		
		public delegate void HttpErrorEventHandler(string orderNumber, HttpStatusCode statusCode);
		
		protected override void OnInit(EventArgs e)
		{
			base.OnInit(e);
			HttpWebResponse httpWebResponse;
			string orderNumber = Page.Request.Form["item_number"];
			string payPalUrl = WebConfigurationManager.AppSettings["PayPalUrl"];
			if (payPalUrl == null || payPalUrl.Length == 0)
			{
				payPalUrl = "https://www.paypal.com/cgi-bin/webscr";
			}
			else
			{
				payPalUrl += "/cgi-bin/webscr";
			}
			HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(payPalUrl);
			httpWebRequest.Method = "POST";
			httpWebRequest.ContentType = "application/x-www-form-urlencoded";
			NameValueCollection form = Page.Request.Form;
			// A key that has several values yields one pair per value, so fields a=1 and b="x y"
			// give "a=1&b=x+y&cmd=_notify-validate".
			string validationRequest = string.Join("&", form.AllKeys.SelectMany(key => form.GetValues(key).Select(value => HttpUtility.UrlEncode(key) + "=" + HttpUtility.UrlEncode(value)))) + "&cmd=_notify-validate";
			// UrlEncode output is ASCII, so its character count equals the byte count sent.
			httpWebRequest.ContentLength = validationRequest.Length;
			StreamWriter streamWriter = new StreamWriter(httpWebRequest.GetRequestStream());
			streamWriter.Write(validationRequest);
			streamWriter.Close();
			try
			{
				httpWebResponse = (HttpWebResponse)httpWebRequest.GetResponse();
			}
			catch (WebException ex) when (ex.Response is HttpWebResponse)
			{
				// An error status throws; its response goes on to the HttpError branch below.
				httpWebResponse = (HttpWebResponse)ex.Response;
			}
			if (httpWebResponse.StatusCode == HttpStatusCode.OK)
			{
				StreamReader streamReader = new StreamReader(httpWebResponse.GetResponseStream());
				string payPalResponse = streamReader.ReadToEnd();
				streamReader.Close();
				if (payPalResponse == "VERIFIED")
				{
					// A missing payment_status becomes an empty string, so no event is raised.
					if ((Page.Request.Form["payment_status"] ?? "").ToUpper() == "COMPLETED")
					{
						// With the invariant culture, mc_gross "12.50" parses as 12.5 whatever the
						// server's culture is.
						PaymentVerified?.Invoke(orderNumber, Convert.ToSingle(Page.Request.Form["mc_gross"], CultureInfo.InvariantCulture), Page.Request.Form["receiver_email"], Page.Request.Form);
					}
				}
				else
				{
					PaymentError?.Invoke(orderNumber, payPalResponse);
				}
			}
			else
			{
				HttpError?.Invoke(orderNumber, httpWebResponse.StatusCode);
			}
		}
		
		protected override void CreateChildControls()
		{
			// Clearing first stops the label from being added twice if child controls are created
			// again.
			Controls.Clear();
			if (DesignMode)
			{
				Label label = new Label();
				label.Text = "PayPal Responder Control";
				Controls.Add(label);
			}
		}
	}
}
