/*
 * Talks to a JSON web API to sync this program's bookings, categories, users, bank accounts,
 * templates, tags and settings with a web app. Connect must run first. It stores a bearer token
 * for the Authorization header and a surrogate that keys the encryption of names, amounts and
 * notes going out and the decryption of bookings coming in. Most public methods probe the site
 * with IsUrlAvailable, build a payload of an "information" block with the local Olson time zone
 * and a "data" list, and send it through HttpWebRequest, which throws unless the reply carries
 * status code 0. Their failures become a message box plus false or null.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using System.Windows;
using System.Xml.Linq;
using Finanzmanager.AES;
using Finanzmanager.CustomTypes.WebSync;
using Finanzmanager.Model;
using Finanzmanager.Utilities;
using Microsoft.Practices.Unity;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Booking = Finanzmanager.Model.Booking;
using Tag = Finanzmanager.Model.Tag;

namespace Finanzmanager.Classes.Services 
{
    /// <summary>
    /// Owns one WebClient for reachability probes and releases it in Dispose. One instance holds
    /// one login session, so token and surrogate live as long as the object.
    /// </summary>
    public class WebSync : IDisposable 
    {
        private const bool XDebug = false;
        private const bool WriteALog = false;
        /// <summary>
        /// Stamped by HttpWebRequest after each successful call except status and login calls.
        /// VerifyLoggedInState treats a missing stamp as logged out.
        /// </summary>
        private DateTime? _lastWebOperation;
        private bool disposedValue;

		/// <summary>
		/// Set by Unity property injection. lng, ProgramSetting and ProgramInfo resolve through it
		/// on every access, so it must be assigned before any method that uses them runs.
		/// </summary>
		[Dependency] public IUnityContainer IUContainer { get; set; }
        private Finanzmanager.Contracts.Repository.ILngRepository lng => IUContainer.Resolve<Finanzmanager.Contracts.Repository.ILngRepository>();
        public Repositories.ProgramSetting ProgramSetting => IUContainer.Resolve<Repositories.ProgramSetting>();
        public Repositories.ProgramInfo ProgramInfo => IUContainer.Resolve<Repositories.ProgramInfo>();

        public string Website { get; }
        /// <summary>
        /// Not a cached flag: every read runs VerifyLoggedInState, which may send a request to
        /// api/login/state.
        /// </summary>
        public bool IsLoggedIn => VerifyLoggedInState();

        /// <summary>
        /// Filled by Connect from the access_token field of the login reply, and passed as ApiToken
        /// by every authenticated call.
        /// </summary>
        private string BearerToken { get; set; } = string.Empty;
        /// <summary>
        /// Filled by Connect. EncryptValue and ParseBookingsWebContent use it as key material, and
        /// UpdateTags also sends it in the request body.
        /// </summary>
        private string Surrogate { get; set; } = string.Empty;
        private string SessionID { get; set; } = string.Empty;
        private int LoginID { get; set; }
        /// <summary>
        /// Used by IsUrlAvailable and HttpWebRequest_Old. The JSON calls build their own
        /// HttpWebRequest, so cookies kept by this client are not sent with them.
        /// </summary>
        private CustomTypes.WebClient WebClient { get; set; }

        /// <summary>
        /// Website is concatenated directly with paths such as "api/status" in HttpWebRequest, so
        /// it must already end with a slash for the resulting URL to be well formed.
        /// </summary>
        public WebSync(string Website) 
        {
            this.Website = Website;

            // The timeout of 3600000 ms is one hour and applies to this client's probes.
            WebClient = new CustomTypes.WebClient() 
            {
                UseCookie = true,
                KeepAlive = false,
                Timeout = 3600000,
                Proxy = WebRequest.DefaultWebProxy,
                Credentials = CredentialCache.DefaultCredentials 
            };
        }
            
        #region private methods ---------------------------------------------------------------------------------------
        private void WriteLog(string Message) 
        {
			try
			{
			}
            catch
            {
            }
        }

        /// <summary>
        /// Builds a fresh OpenSSL helper per value, keyed with Surrogate and a fixed passphrase.
        /// Every outgoing encrypted field therefore depends on Connect having stored the server's
        /// surrogate.
        /// </summary>
        private string EncryptValue(string value) 
        {
            OpenSSL aes = new OpenSSL(Surrogate, "PASSPHRASE_PLACEHOLDER");
            return aes.Encrypt(value);
        }

        /// <summary>
        /// Fetches bookings from api/booking/unsynced or api/booking/synced and turns each into an
        /// ImportBooking linked to local categories, users, bank accounts and tags. Bookings whose
        /// user cannot be matched are dropped. So are bookings whose user hides their data and is
        /// not the current user. Throws when the server is unreachable or the API reports an error;
        /// the public wrappers catch that.
        /// </summary>
        private List<ImportBooking> ParseBookingsWebContent(List<BankAccount> BankAccounts, bool GetUnsyncedBookings = true)
        {
			WriteLog("Load bookings from web serivce ...");
            List<ImportBooking> Bookings = new List<ImportBooking>();

            // Probing first gives an unreachable server the localized message instead of a raw web
            // exception.
            if (!IsUrlAvailable(Website)) 
                throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));

            string apiPath = "api" + (GetUnsyncedBookings ? "/booking/unsynced" : "/booking/synced");
			// POST with no body. HttpWebRequest verifies the status, so "data" is only read from a
			// successful reply.
			JObject DocRequest = HttpWebRequest(Website, apiPath, BearerToken, null, "POST", false);
            WriteLog("Processing convert response json with bookings ...");
            foreach (var booking in DocRequest["data"]) 
            {
                WriteLog($"Processing convert 'booking' into object -> {booking.ToString()} ...");

                // Decrypt is called with the surrogate before any field of BookingData is copied
                // into the model.
                CustomTypes.WebSync.Booking BookingData = booking.ToObject<CustomTypes.WebSync.Booking>();
                WriteLog($"Decrypt content with surrogate ...");
                BookingData.Decrypt(Surrogate);

                WriteLog($"Convert 'booking' into a Model ...");

                // ImportMe mirrors the endpoint: unsynced bookings start marked for import, synced
                // ones unmarked. Is_Expenditure equal to 1 maps to Expenditure and any other value
                // to Revenue. A null notice becomes an empty string.
                ImportBooking NewBooking = new ImportBooking(ProgramInfo.TranslatedBookingKinds) 
                {
                    ImportMe                    = GetUnsyncedBookings,
                    WebID                       = BookingData.Id,
                    WebUserID                   = BookingData.User_Id,
                    Date                        = BookingData.Date,
                    Purpose                     = BookingData.Purpose,
                    Notice                      = (BookingData.Notice != null ? BookingData.Notice : ""),
                    BookingColors               = ProgramSetting.BookingColors,
                    TranslatedKinds             = ProgramInfo.TranslatedBookingKinds,
                    Kind                        = (BookingData.Is_Expenditure == 1 ? Booking.Expenditure : Booking.Revenue),
                };

                // The incoming amount string is treated as using a dot as decimal separator, while
                // decimal.Parse uses the current culture. Replacing the dot first keeps the value:
                // "12.50" under a comma culture becomes "12,50" and parses to 12.50.
                if (CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator != ".") 
                {
					string amount = BookingData.Amount;
					amount = amount.Replace(".", CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator);

					NewBooking.Amount = decimal.Parse(amount);
                } 
                else 
                {
					NewBooking.Amount = decimal.Parse(BookingData.Amount);
				}

                // Find returns null when no local record has the id, leaving Category or User
                // unset. A null User drops the booking further down.
                NewBooking.Category = ProgramInfo.Categories.ToList().Find(lCategory => lCategory.ID == BookingData.Category_Id);
                NewBooking.User     = ProgramInfo.ProgramUser.ToList().Find(lUser => lUser.ID == BookingData.Booking_User_Id);
                // An id of 0 or below means no account, so BankAccount stays unset.
                if (BookingData.Bank_Account_Id > 0) 
                {
                    NewBooking.BankAccount = BankAccounts.ToList().Find(lBankAccount => lBankAccount.ID == BookingData.Bank_Account_Id);
                }
                
                // Offset data counts only when both the offset account id and the offset flag are
                // positive. If the id matches no local account, IsOffsetBooking is still true with
                // a null OffsetBankAccount.
                if (BookingData.Offset_Bank_Account_Id > 0 && BookingData.Is_Offset_Booking > 0) 
                {
					NewBooking.IsOffsetBooking = true;
					NewBooking.OffsetBankAccount = BankAccounts.ToList().Find(lBankAccount => lBankAccount.ID == BookingData.Offset_Bank_Account_Id);
                }

                // add tags to booking
                foreach (CustomTypes.WebSync.Tag tag in BookingData.Tags) 
                {
                    // Blank or whitespace-only tag names are ignored.
                    if (!string.IsNullOrEmpty(tag.Name) && !string.IsNullOrWhiteSpace(tag.Name))
                    {
                        bool tagExists = false;
                        // Matching ignores case via ToLower, so "Food" from the web attaches a
                        // local tag named "food". Every local tag whose name matches is added.
                        foreach (Tag availableTags in ProgramInfo.Tags) 
                        {
                            if (tag.Name.ToLower() == availableTags.Name.ToLower()) 
                            {
                                tagExists = true;
                                NewBooking.Tags.Add(availableTags);
                            }
                        }
    
                        // Names with no local match become new Tag objects with ID -1 instead of a
                        // local id.
                        if (!tagExists) 
                        {
                            NewBooking.Tags.Add(new Tag() { Name = tag.Name, ID = -1 });
                        }
                    }
                }

                // This filter needs the resolved User, so it runs after the full mapping.
                if (NewBooking.User == null) continue;
                // Bookings of users who hide their data are kept only when that user is the
                // current user.
                if (NewBooking.User.HideMyData && 
                    !NewBooking.User.ID.Equals(ProgramInfo.CurrentUser.ID)) continue;
    
                Bookings.Add(NewBooking);
            }

            return Bookings;
        }

        private void WriteWebRequestToXml(List<KeyValuePair<string, string>> Parameter) 
        {
            try 
            {
            } catch (Exception) { }
        }
        /// <summary>
        /// Ensures a WebSync folder inside a program folder under %APPDATA%, creating either level
        /// if missing, and reports whether the final folder exists. The second level is joined with
        /// a literal backslash, which assumes Windows paths.
        /// </summary>
        private bool CheckLogDir() 
        {
            string LogDir = System.IO.Path.Combine(Environment.GetEnvironmentVariable("APPDATA"), "SybeTro");

            if (!System.IO.Directory.Exists(LogDir)) 
            {
                System.IO.Directory.CreateDirectory(LogDir);
            }

            LogDir = LogDir + @"\WebSync";
            if (!System.IO.Directory.Exists(LogDir)) 
            {
                System.IO.Directory.CreateDirectory(LogDir);
            }

            return System.IO.Directory.Exists(LogDir);
        }
        
        /// <summary>
        /// Reads the site root through WebClient. Any exception, such as a timeout or an error
        /// status, yields false instead of propagating, and a null stream also counts as
        /// unavailable.
        /// </summary>
        private bool IsUrlAvailable(string Url) 
        {
            try
            {
                var stream = WebClient.OpenRead(Url);
                if (stream == null) 
                    return false;

                stream.ToString();
                // Disposing the stream releases the probe's connection before the real request is
                // sent.
                stream.Dispose();
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Form-encoded POST that expects an XML reply. It posts Parameter as name/value pairs,
        /// decodes the bytes as UTF-8 and parses them with XDocument. Any failure logs the raw
        /// reply text and rethrows it wrapped in a localized exception.
        /// </summary>
        private XDocument HttpWebRequest_Old(string Url, List<KeyValuePair<string, string>> Parameter)
        {
            string RequestContent = string.Empty;
            try
            {
                #region collect web parameter
                NameValueCollection Query = new NameValueCollection();
                foreach (KeyValuePair<string, string> lPair in Parameter)
                {
                    Query.Add(lPair.Key, lPair.Value);
                }
                #endregion

                // WebClient
                byte[] RequestBytes = WebClient.UploadValues(Url, "POST", Query);
                
                RequestContent = new UTF8Encoding().GetString(RequestBytes);
                XDocument XDocRequest = XDocument.Parse(RequestContent);

                WriteLog(XDocRequest.ToString());

                if (Parameter != null && Parameter.Count > 0) 
                {
                    List<string> NoLastWebOperation = new List<string>() { "get-controller-version", "get-login-state", "login" };
                    // The operation name comes from a "method" parameter, matched
                    // case-insensitively. If there is none, Find returns a default pair whose
                    // Value is null; Contains(null) is false, so the timestamp is still set.
                    KeyValuePair<string, string> WebOperationPair = Parameter.Find(lParameter => lParameter.Key.Equals("method", StringComparison.InvariantCultureIgnoreCase));
                    
                    try { if (!NoLastWebOperation.Contains(WebOperationPair.Value)) { _lastWebOperation = DateTime.Now; } } catch (Exception) { }
                }
                return XDocRequest;
            }
            catch (Exception e)
            {
                WriteLog(RequestContent);
                throw new Exception(lng.GetValue("WebSync", "HttpWebRequestError", "Der Webinhalt konnte nicht angefordert werden."), e);
            }
        }
        #endregion

        #region all ecommerce http requests goes here
        /// <summary>
        /// Sends RequestMethod to Site+Api with JSON content and accept headers, an optional bearer
        /// token and an optional serialized body. It parses the whole reply as a JObject and,
        /// unless SkipVerify is set, checks its status with VerifyApiResponse. A non-success HTTP
        /// status makes GetResponse throw a WebException, and an unparsable reply throws from
        /// JObject.Parse; callers rely on both propagating.
        /// </summary>
        private JObject HttpWebRequest(string Site, string Api, string ApiToken, object JsonData = null, string RequestMethod = "POST", bool SkipVerify = false) 
        {
            var url = $"{Site}{Api}";
            url ??= "";

            // The normalized Api only feeds the timestamp exclusion below; for example, "/login"
            // becomes "login" and then "api/login". The URL was already built from the argument as
            // passed.
            if (!string.IsNullOrEmpty(Api)) 
            {
                Api = Api.StartsWith("/") ? Api.Substring(1) : Api;
                Api = (!Api.StartsWith("api/") ? $"api/{Api}" : Api);
            }

			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
            
            request.ContentType = "application/json";
            request.Accept = "application/json";
            request.Method = RequestMethod;
            request.Timeout = 300_000; // 5min;

            // Status and login calls pass null and go without an Authorization header.
            if (ApiToken != null)
            {
                request.Headers.Add("Authorization", $"Bearer {ApiToken}");
            }
            // The writer is declared inside this block, so it is disposed at the block's end. That
            // flushes and closes the request stream, completing the body before GetResponse runs.
            if (JsonData != null) 
            {
                string stJsonData = JsonConvert.SerializeObject(JsonData, Formatting.Indented);

                using var streamWriter = new System.IO.StreamWriter(request.GetRequestStream());
                streamWriter.Write(stJsonData);
            }

            var response = (HttpWebResponse)request.GetResponse();
            using var reader = new System.IO.StreamReader(response.GetResponseStream());
            JObject resultJsonObject = JObject.Parse(reader.ReadToEnd());

            // VerifyApiResponse either returns true or throws, so a rejected reply never reaches
            // the timestamp update.
            if (!SkipVerify) 
            {
                VerifyApiResponse(resultJsonObject);
            }

            // This is a prefix match, so "api/login" also covers "api/login/state". The try
            // swallows any error here, so the timestamp step cannot turn a successful reply into a
            // failure.
            List<string> exludeLastWebOps = new List<string>() { "api/status", "api/login/state", "api/login" };
            try { if (exludeLastWebOps.Find(exclude => Api.StartsWith(exclude)) == null) { _lastWebOperation = DateTime.Now; } } catch (Exception) { }
            return resultJsonObject;
        }
        /// <summary>
        /// Accepts only a reply whose "status" object has Code 0. Otherwise it throws with that
        /// code and message, or with a top-level "message", or with a generic error when neither
        /// field exists. For example, a status with Code 3 and Message "x" throws "Code 3; Message
        /// x".
        /// </summary>
        private bool VerifyApiResponse(JObject Response) 
        {
            if (Response["status"] != null) 
            {
                Status status = Response["status"].ToObject<Status>();
                if (status.Code == 0) return true;

                throw new Exception($"ERROR! API-Response -> Code {status.Code}; Message {status.Message}");
            }
            else if (Response["message"] != null) 
            {
                throw new Exception($"ERROR! API-Response: {Response["message"]}");
            }
            
            throw new Exception("API-Response doesn't contain any status!");
        }
        #endregion
        /// <summary>
        /// Being logged in requires a token, a recorded operation timestamp and a server reply with
        /// "logged-in" true. Because api/login does not set _lastWebOperation, this stays false
        /// right after Connect until another request, such as fetching bookings, has succeeded.
        /// SkipVerify is true so a reply without "status" is still read, and any error reads as
        /// logged out.
        /// </summary>
        private bool VerifyLoggedInState() 
        {
            try 
            {
                if (string.IsNullOrEmpty(BearerToken)) return false;
                if (!_lastWebOperation.HasValue || !_lastWebOperation.HasValue) return false;

                var Response = HttpWebRequest(Website, "api/login/state", BearerToken, null, "POST", true);

                // A missing field means false. A non-boolean value makes the cast throw, which the
                // catch also turns into false.
                return Response["logged-in"] != null ? (bool)((JValue)Response["logged-in"]).Value : false;
            } 
            catch 
            {
                return false;
            }
        }
        /// <summary>
        /// Unauthenticated GET of api/status. Returns data.version as a string, or a fixed notice
        /// if it is absent. On error it returns the exception message after reporting it through
        /// the global handler, so the result is not necessarily a version number.
        /// </summary>
        public string GetWebAppSyncVersion() 
        {
            try 
            {
                WriteLog("Processing get web sync controller version ...");
                if (!IsUrlAvailable(Website)) 
                    throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));

				JObject response = HttpWebRequest(Website, "api/status", null, null, "GET", false);
                if (response["data"] != null && response["data"]["version"] != null) 
                    return response["data"]["version"].ToString();

                return "Could not determine web app version!";
            }
            catch (Exception ex)
            {
                App.GlobalExceptionHandler(ex, false);
                return ex.Message;
            }
        }
        /// <summary>
        /// Reads api/user-meta, where data is a list of single-property objects, into a dictionary
        /// keyed by the lowercase property name. A value becomes a DateTime when Common.IsDate
        /// accepts it, a bool for true/false text, and otherwise the raw JSON value. Names whose
        /// value isn't exactly a JValue keep an empty string.
        /// </summary>
        public Dictionary<string, object> GetWebAppUserSettings() 
        {
            try
            { 
                Dictionary<string, object> receivedSettings = new Dictionary<string, object>();
    			
    			WriteLog("Processing get web sync settings ...");
                if (!IsUrlAvailable(Website)) 
                    throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));
    
				JObject response = HttpWebRequest(Website, "api/user-meta", BearerToken, null, "GET", false);
                if (response["data"] != null) 
                {
    				// Only the first property of each object is read. Later objects with the same
    				// lowercase name overwrite earlier values.
    				foreach (JObject jsonObject in response["data"]) 
                    {
                        if (jsonObject != null && jsonObject.First != null && jsonObject.First.GetType() == typeof(JProperty)) 
                        {
							JProperty property = (JProperty)jsonObject.First;
							if (!receivedSettings.ContainsKey(property.Name.ToLower())) 
                            {
								receivedSettings.Add(property.Name.ToLower(), "");
							}
    
                            if (property.Value != null && property.Value.GetType() == typeof(JValue)) 
                            {
								JValue value = (JValue)property.Value;
                                if (Common.IsDate(value.Value)) 
                                {
									receivedSettings[property.Name.ToLower()] = DateTime.Parse(value.Value.ToString());
    							    continue;
    						    }
    
                                // The text comparison catches "true" and "false" in any letter
                                // case. The TryParse branch below also accepts forms that
                                // bool.TryParse allows, such as surrounding whitespace.
                                if (value.Value.ToString().ToLower() == "false" || value.Value.ToString().ToLower() == "true") 
                                {
                                    receivedSettings[property.Name.ToLower()] = bool.Parse(value.Value.ToString());
                                    continue;
                                }
    
                                if (bool.TryParse(value.Value.ToString(), out _)) 
                                {
                                    receivedSettings[property.Name.ToLower()] = bool.Parse(value.Value.ToString());
                                    continue;
                                }
    
                                receivedSettings[property.Name.ToLower()] = value.Value;
                            }
                        }
                    }
    
                    return receivedSettings;
				}
                
                throw new Exception("Could not read user setting in web app!");
            } 
            catch (Exception ex) 
            {
                // Any failure, including a reply without data, shows the localized text plus the
                // exception message and returns null, so callers must handle null.
                App.ShowMsgBox(lng.GetValue("WebSync", "GetWebAppUserSettingsError", "Beim Laden der Benutzereinstellungen trat ein Fehler auf!") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return null;
            }
        }
        /// <summary>
        /// Logs in with email and password and, on success, stores BearerToken and Surrogate, which
        /// all authenticated calls and all encryption need. Empty credentials return false without
        /// contacting the server. A reply lacking either field throws. If only the surrogate is
        /// missing, the token has already been stored.
        /// </summary>
        public bool Connect(string Username, string Password) {
            try
            {
                WriteLog("Processing login ...");
                if (string.IsNullOrEmpty(Username) || string.IsNullOrEmpty(Password)) return false;
                if (!IsUrlAvailable(Website)) 
                    throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));
    
                var JsonData = new Dictionary<string, object>() {
                    { "email", Username },
                    { "password", Password }
                };
                
				// No token exists yet, so this request goes without an Authorization header.
				JObject response = HttpWebRequest(Website, "api/login", null, JsonData, "POST", false);
                if (response["access_token"] != null) 
                {
                    BearerToken = response["access_token"].ToString();
                } 
                else 
                {
                    throw new Exception("The request provide no token!");
                }
                if (response["surrogate"] != null) 
                {
                    Surrogate = response["surrogate"].ToString();
                } 
                else 
                {
                    throw new Exception("The request provide no surrogate!");
                }

                return true;
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(lng.GetValue("WebSync", "ConnectError", "Beim Herstellen einer Verbindung trat ein Fehler auf.") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }
            finally
            {
                WriteLog("Processing login finished");
            }
        }

        /// <summary>
        /// Returns the bookings still to import, or null after a message box when anything fails.
        /// </summary>
        public List<ImportBooking> GetUnsyncedBookings(List<BankAccount> BankAccounts)
        {
            try
            {
              return ParseBookingsWebContent(BankAccounts);
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(lng.GetValue("WebSync", "GetBookingsError", "Beim Laden der Buchungen trat ein Fehler auf!") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return null;
            }
            finally
            {
                WriteLog("Processing login finished");
            }
        }

        /// <summary>
        /// Works like GetUnsyncedBookings but loads already synced bookings, which come back with
        /// ImportMe false.
        /// </summary>
        public List<ImportBooking> GetSyncedBookings(List<BankAccount> BankAccounts) 
        {
            try
            {
              return ParseBookingsWebContent(BankAccounts, false);
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(lng.GetValue("WebSync", "GetBookingsError", "Beim Laden der Buchungen trat ein Fehler auf!") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return null;
            }
            finally
            {
                WriteLog("Processing login finished");
            }
        }

        /// <summary>
        /// Tells the server which booking ids are now synced with a PUT of a bare array such as
        /// [{"id":5},{"id":9}], without the information wrapper other updates use. An empty list
        /// still sends an empty array.
        /// </summary>
        public bool NotifyAboutSyncedBookings(List<int> BookingIDs) {
            try 
            {
                WriteLog("Processing notify about synced bookings ...");
                if (!IsUrlAvailable(Website)) 
                    throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));

				IList<object> bookingList = new List<object>();
				foreach (int id in BookingIDs) 
                {
					bookingList.Add(new { id = id });
				}

				HttpWebRequest(Website, "api/booking/synced", BearerToken, bookingList, "PUT", false);
                return true;
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(lng.GetValue("WebSync", "NotifySyncedBookingsError", "Beim Aktualisieren der synchronisierten Buchungen trat ein Fehler auf.") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }
            finally
            {
                WriteLog("Processing notify about synced bookings finished");
            }
        }
        /// <summary>
        /// Each category goes out as id, encrypted name and parent_id. Unlike the other update
        /// calls, the information block here also carries type "booking".
        /// </summary>
        public bool UpdateCategories(List<Category> Categories) 
        {
            try 
            {
                WriteLog("Processing updates categories ...");
                if (!IsUrlAvailable(Website)) 
                    throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));

				IList<object> categoryList = new List<object>();
                foreach (Category category in Categories) {
					categoryList.Add(new {
                        category = new {
                            id        = category.ID,
                            name      = EncryptValue(category.Name),
                            parent_id = category.ParentID
                        }
                    });
				}

				// TimeZoneIdToOlson receives the local machine's zone id with "Europe/Berlin" as
				// its second argument. The same information block is built for each update call
				// below.
				var JsonData = new Dictionary<string, object>() {
                    { "information", new { 
                        time_zone = CustomTypes.TimeZone.TimeZoneIdToOlson(TimeZoneInfo.Local.Id, "Europe/Berlin"),
                        type      = "booking"
                    }},
                    { "data", categoryList }
                };
                
                HttpWebRequest(Website, "api/category/update", BearerToken, JsonData, "POST", false);
                return true;
            } 
            catch (Exception ex) 
            {
                App.ShowMsgBox(lng.GetValue("WebSync", "UpadeCategoriesError", "Beim Aktualisieren der Kategorien trat ein Fehler auf!") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            } 
            finally 
            {
                WriteLog("Processing update categories finished");
            }
        }
        /// <summary>
        /// Sends revenue and expenditure per category, date, bank account and user. The numbers are
        /// turned into text with ToString() under the current culture before encryption, so the
        /// decimal separator follows the machine's culture.
        /// </summary>
        public bool UpdateCategoryValues(List<CategoryValues> CategoryValues) 
        {
            try 
            {
                WriteLog("Processing update category values ...");
                if (!IsUrlAvailable(Website)) 
                    throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));

				IList<object> categoryValueList = new List<object>();

				foreach (CategoryValues categoryValue in CategoryValues) 
                {
					categoryValueList.Add(new Dictionary<string, object>() { 
                        { "category-balance", new { 
                            date            = categoryValue.Date, 
                            revenue         = EncryptValue(categoryValue.Revenue.ToString()),
	    				    expenditure     = EncryptValue(categoryValue.Expenditure.ToString()),
	    				    bank_account_id = categoryValue.BankAccountID,
	    				    category_id     = categoryValue.CategoryID,
	    				    user_id         = categoryValue.UserID
    				    }}
				    });
				}

                var JsonData = new Dictionary<string, object>() {
                    { "information", new { 
                        time_zone = CustomTypes.TimeZone.TimeZoneIdToOlson(TimeZoneInfo.Local.Id, "Europe/Berlin")
                    }},
                    { "data", categoryValueList }
                };

                HttpWebRequest(Website, "api/category/balance/update", BearerToken, JsonData, "POST", false);
                return true;
            } 
            catch (Exception ex) 
            {
                App.ShowMsgBox(lng.GetValue("WebSync", "UpadeCategoriesError", "Beim Aktualisieren der Kategorien trat ein Fehler auf!") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            } 
            finally 
            {
                WriteLog("Processing update category values finished");
            }
        }
        /// <summary>
        /// Sends booking users with encrypted name and password. Json.NET keeps anonymous member
        /// names as written, so these keys go out capitalized as "Id", "Name" and "Password",
        /// unlike the other payloads.
        /// </summary>
        public bool UpdateUsers(List<User> Users) 
        {
            try 
            {
                WriteLog("Processing update users ...");
                if (!IsUrlAvailable(Website)) 
                    throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));

                IList<object> userList = new List<object>();
                foreach (User user in Users) {
                    userList.Add(new
                    {
                        booking_user = new
                        {
                            Id          = user.ID,
                            Name        = EncryptValue(user.Name),
                            Password    = EncryptValue(user.Password)
                        }
                    });
                }

                var JsonData = new Dictionary<string, object>() {
                    { "information", new { 
                        time_zone = CustomTypes.TimeZone.TimeZoneIdToOlson(TimeZoneInfo.Local.Id, "Europe/Berlin")
                    }},
                    { "data", userList }
                };

                HttpWebRequest(Website, "api/booking-user/update", BearerToken, JsonData, "POST", false);
                return true;
            } 
            catch (Exception ex) 
            {
                App.ShowMsgBox(lng.GetValue("WebSync", "UpadeUsersError", "Beim Aktualisieren der Benutzer trat ein Fehler auf!") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            } 
            finally 
            {
                WriteLog("Processing update users finished");
            }
        }
        /// <summary>
        /// Each account's User must be set. A null User throws while the list is built and ends in
        /// the message box with false.
        /// </summary>
        public bool UpdateBankAccounts(List<BankAccount> BankAccounts) 
        {
            try 
            {
                WriteLog("Processing update bankaccounts ...");
                if (!IsUrlAvailable(Website)) 
                    throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));

				IList<object> bankaccountList = new List<object>();
				foreach (BankAccount bankaccount in BankAccounts) 
                {
					bankaccountList.Add(new Dictionary<string, object>() {
						{ "bank-account", new {
							id      = bankaccount.ID,
							name    = EncryptValue(bankaccount.Name),
							user_id = bankaccount.User.ID
						}}
					});
				}

				var JsonData = new Dictionary<string, object>() {
                    { "information", new { 
                        time_zone = CustomTypes.TimeZone.TimeZoneIdToOlson(TimeZoneInfo.Local.Id, "Europe/Berlin")
                    }},
                    { "data", bankaccountList }
                };

                HttpWebRequest(Website, "api/bank-account/update?", BearerToken, JsonData, "POST", false);
                return true;
            } 
            catch (Exception ex) 
            {
                App.ShowMsgBox(lng.GetValue("WebSync", "UpadeUsersError", "Beim Aktualisieren der Benutzer trat ein Fehler auf!") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            } 
            finally 
            {
                WriteLog("Processing update bankaccounts finished");
            }
        }
        /// <summary>
        /// Balance, revenue and expenditure are each converted with ToString() under the current
        /// culture and then encrypted.
        /// </summary>
        public bool UpdateBankAccountValues(List<BankAccountBalance> BankAccountValues) 
        {
            try 
            {
                WriteLog("Processing update bankaccount values ...");
                if (!IsUrlAvailable(Website)) 
                    throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));

                IList<object> bankaccountValueList = new List<object>();
                foreach (BankAccountBalance bankaccountValue in BankAccountValues) 
                {
                    bankaccountValueList.Add(new Dictionary<string, object>() {
                        { "bank-account-balance", new {
	    				    date            = bankaccountValue.Date,
	    				    balance         = EncryptValue(bankaccountValue.Balance.ToString()),
	    				    revenue         = EncryptValue(bankaccountValue.Revenue.ToString()),
	    				    expenditure     = EncryptValue(bankaccountValue.Expenditure.ToString()),
	    				    bank_account_id = bankaccountValue.BankAccountID,
	    				    user_id         = bankaccountValue.UserID
                        }}
                    });
                }

                var JsonData = new Dictionary<string, object>() {
                    { "information", new { 
                        time_zone = CustomTypes.TimeZone.TimeZoneIdToOlson(TimeZoneInfo.Local.Id, "Europe/Berlin")
                    }},
                    { "data", bankaccountValueList }
                };

                HttpWebRequest(Website, "api/bank-account/balance/update", BearerToken, JsonData, "POST", false);
                return true;
            } 
            catch (Exception ex) 
            {
                App.ShowMsgBox(lng.GetValue("WebSync", "UpadeBankAccountBalancesError", "Beim Aktualisieren der Kontostände trat ein Fehler auf!") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            } 
            finally 
            {
                WriteLog("Processing update bank account values finished");
            }
        }
        /// <summary>
        /// Sends booking templates. A missing category, bank account or offset account becomes id
        /// 0, and User must be set. Template tag names go out as plain strings, whereas
        /// UpdateBookings encrypts each tag name.
        /// </summary>
        public bool UpdateBookingTemplatesValues(List<BookingTemplate> BookingTemplates) 
        {
            try 
            {
                WriteLog("Processing update booking templates ...");
                if (!IsUrlAvailable(Website)) 
                    throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));

                IList<object> templateList = new List<object>();
                foreach (BookingTemplate template in BookingTemplates) 
                {
					List<string> Tags = new List<string>();
					foreach (Tag tag in template.Tags) 
                    {
						Tags.Add(tag.Name);
					}

					templateList.Add(new Dictionary<string, object>() {
						{ "booking-template", new {
							tags                    = Tags,
							id                      = template.ID,
							user_id                 = template.User.ID,
							is_offset_booking       = template.IsOffsetBooking,
							notice                  = EncryptValue(template.Notice),
							purpose                 = EncryptValue(template.Purpose),
							description             = EncryptValue(template.Description),
                            is_expenditure          = (template.Kind == Model.Booking.Expenditure),
							category_id             = template.Category != null ? template.Category.ID : 0,
							bank_account_id         = template.BankAccount != null ? template.BankAccount.ID : 0,
							offset_bank_account_id  = template.OffsetBankAccount != null ? template.OffsetBankAccount.ID : 0
						}}
                    });
                }

                var JsonData = new Dictionary<string, object>() {
                    { "information", new { 
                        time_zone = CustomTypes.TimeZone.TimeZoneIdToOlson(TimeZoneInfo.Local.Id, "Europe/Berlin")
                    }},
                    { "data", templateList }
                };
                
                HttpWebRequest(Website, "api/booking-template/update", BearerToken, JsonData, "POST", false);
                return true;
            } 
            catch (Exception ex) 
            {
                App.ShowMsgBox(lng.GetValue("WebSync", "UpdateBookingTemplatesError", "Beim Aktualisieren der Vorlagen trat ein Fehler auf!") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            } 
            finally 
            {
                WriteLog("Processing update bank account values finished");
            }
        }
        /// <summary>
        /// Every setting is sent as a string inside one flat data object rather than a list.
        /// LastSync and ConsiderOffsetBookings go as their ToString() text.
        /// </summary>
        public bool UpdateUserSettings(CustomTypes.WebSyncUserSettings Settings) 
        {
            try 
            {
                WriteLog("Processing update user settings ...");
                if (!IsUrlAvailable(Website)) 
                    throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));

				IDictionary<string, string> dataContent = new Dictionary<string, string>() {
					{ "thousandDelimiter",          Settings.T_Delimiter },
					{ "decimalDelimiter",           Settings.D_Delimiter },
					{ "currencyFormat",             Settings.CurrencyFormat },
					{ "lastSync",                   Settings.LastSync.ToString() },
    				{ "considerOffsetBookings",     Settings.ConsiderOffsetBookings.ToString() }
			    };

				var JsonData = new Dictionary<string, object>() {
                    { "information", new { 
                        time_zone = CustomTypes.TimeZone.TimeZoneIdToOlson(TimeZoneInfo.Local.Id, "Europe/Berlin")
                    }},
                    { "data", dataContent }
                };

				HttpWebRequest(Website, "api/user-meta/update", BearerToken, JsonData, "POST", false);
                return true;
            } 
            catch (Exception ex) 
            {
                App.ShowMsgBox(lng.GetValue("WebSync", "UpdateUserSettingsError", "Beim Aktualisieren der Benutzereinstellungen trat ein Fehler auf!") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            } 
            finally 
            {
                WriteLog("Processing update user settings finished");
            }
        }
        /// <summary>
        /// Each pair's Key is the action sent to the server, and its Value is a dynamic object that
        /// must expose id, name and previous. A missing member throws at runtime and ends in the
        /// message box. An empty list returns true after the reachability probe, without sending a
        /// request.
        /// </summary>
        public bool UpdateTags(List<KeyValuePair<string, dynamic>> tags) 
        {
            try 
            {
                WriteLog("Processing update hashtags / tags ...");
                if (!IsUrlAvailable(Website)) 
                    throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));

				IList<object> tagList = new List<object>();
				if (tags.Count <= 0) return true;

				foreach (KeyValuePair<string, dynamic> pair in tags) 
                {
					dynamic tag = pair.Value;
					tagList.Add(new Dictionary<string, object>() {
						{ "action", pair.Key },
						{ "tag", new {
							id          = tag.id,
							name        = EncryptValue(tag.name),
							previous    = EncryptValue(tag.previous)
						}}
					});
				}

                var JsonData = new Dictionary<string, object>() {
                    { "information", new { 
                        time_zone = CustomTypes.TimeZone.TimeZoneIdToOlson(TimeZoneInfo.Local.Id, "Europe/Berlin")
                    }},
                    { "surrogate", Surrogate },
                    { "data", tagList }
                };
                
				HttpWebRequest(Website, "api/tag/update?", BearerToken, JsonData, "POST", false);
                return true;
            } 
            catch (Exception ex) 
            {
                App.ShowMsgBox(lng.GetValue("WebSync", "UpadeTagsError", "Beim Aktualisieren der Tags trat ein Fehler auf!") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            } 
            finally 
            {
                WriteLog("Processing update hashtags / tags finished");
            }
        }
        /// <summary>
        /// Sends bookings in batches produced by Common.SplitArray(bookingData, 1000, 10), one POST
        /// to api/booking/update per batch, with each pair's Key as its action. If a later batch
        /// fails, the earlier batches have already been sent and the method still returns false.
        /// Missing user, category or accounts become 0, and a missing category name becomes an
        /// empty string before encryption.
        /// </summary>
        public bool UpdateBookings(List<KeyValuePair<string, Booking>> bookingData, string defaultValueJournal = null) 
        {
            try 
            {
                WriteLog("Processing update bookings ...");
                if (!IsUrlAvailable(Website)) 
                    throw new Exception(lng.GetValue("WebSync", "ServerUnavailable", "Server ist nicht erreichbar!"));

				foreach (List<KeyValuePair<string, Booking>> splittedBookingPerRequest in Common.SplitArray(bookingData, 1000, 10)) 
                {
					IList<object> bookingList = new List<object>();
					foreach (KeyValuePair<string, Booking> pairData in splittedBookingPerRequest) 
                    {
						Booking booking = pairData.Value;
						var Tags = new List<string>();
						foreach (Tag tag in booking.Tags) 
                        {
							// Tag names are encrypted one by one, so each needs the surrogate
							// stored by Connect.
							Tags.Add(EncryptValue(tag.Name));
						}

						bookingList.Add(new Dictionary<string, object>() {
							{ "action", pairData.Key },
							{ "booking", new {
								tags                    = Tags,
								id                      = booking.ID,
								date                    = booking.Date,
								is_offset_booking       = booking.IsOffsetBooking,
								notice                  = EncryptValue(booking.Notice),
								purpose                 = EncryptValue(booking.Purpose),
								amount                  = EncryptValue(booking.Amount.ToString()),
								is_expenditure          = (booking.Kind == Model.Booking.Expenditure),
								user_id                 = booking.User != null ? booking.User.ID : 0,
								category_id             = booking.Category != null ? booking.Category.ID : 0,
								bank_account_id         = booking.BankAccount != null ? booking.BankAccount.ID : 0,
								category_name           = EncryptValue(booking.Category != null ? booking.Category.Name : ""),
								offset_bank_account_id  = booking.OffsetBankAccount != null ? booking.OffsetBankAccount.ID : 0
							}}
						});
					}

					var JsonData = new Dictionary<string, object>() {
                        { "information", new { 
                            time_zone = CustomTypes.TimeZone.TimeZoneIdToOlson(TimeZoneInfo.Local.Id, "Europe/Berlin")
                        }},
                        { "data", bookingList }
                    };

                    HttpWebRequest(Website, "api/booking/update", BearerToken, JsonData, "POST", false);
				}
                
                return true;
            } 
            catch (Exception ex) 
            {
                App.ShowMsgBox(lng.GetValue("WebSync", "UpadeBookingsError", "Beim Aktualisieren der Buchungen trat ein Fehler auf!") + Environment.NewLine + ex.Message,
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            } 
            finally 
            {
                WriteLog("Processing update bookings finished");
            }
        }
        
        /// <summary>
        /// The WebClient is released on the first Dispose(true). Later calls find disposedValue
        /// already set and do nothing more.
        /// </summary>
        protected virtual void Dispose(bool disposing) 
        {
            if (!disposedValue) 
            {
                if (disposing) {
                    WebClient.Dispose();
                }
            }
            disposedValue = true;
        }
        
        /// <summary>
        /// Runs the disposing path and then suppresses finalization for this instance.
        /// </summary>
        public void Dispose() 
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
