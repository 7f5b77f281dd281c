/*
 * Looks up one person's registry record by first and last name through an HTTP JSON service whose
 * base address comes from the "ictcmsorequest" app setting. The caller fills the write-only
 * properties (credentials, office ID, target names, RecordNumber) plus TKEY, then calls
 * linkageGetPersonInformation once. When TKEY is empty, the method first runs a handshake: it
 * reads the officer's pid/cid from the officer card, fetches a random value, has the card verify
 * the PIN over it, and trades the card's answer for an authentication string. Otherwise it reuses
 * TKEY with OFFICEPID/OFFICECID and goes straight to the name search, whose JSON reply is copied
 * into the returned object.
 */
using System;
using LINKAGECENTER;
using System.Net;

namespace SelbeNex
{
    /// <summary>
    /// Holds the inputs for one lookup. Most inputs are write-only, so the only way to read results
    /// is the returnResultOfPersonalInformation returned by linkageGetPersonInformation.
    /// </summary>
    public class clsPersonInformationByNameLinkageCenter
    {
        /// <summary>
        /// Assigned through UserID but not read by linkageGetPersonInformation.
        /// </summary>
        private int _userID = 0;
        /// <summary>
        /// _userName and _password are URL-escaped and sent as the first two path segments of every
        /// service request.
        /// </summary>
        private string _userName;
        private string _password;
        /// <summary>
        /// Logged before the handshake and overwritten with the pid of the person found.
        /// </summary>
        private string _targetPID;
        /// <summary>
        /// Empty means run the full random/PIN/authentication handshake, and non-empty is sent as
        /// the authentication string. It must not be null: the Trim call that tests it would throw,
        /// and the catch would turn that into a code "1" result.
        /// </summary>
        private string _TKEY;
        /// <summary>
        /// Used only when TKEY is non-empty, in place of the pid/cid read from the officer card.
        /// </summary>
        private string _OFFICEPID;
        private string _OFFICECID;
        /// <summary>
        /// Sent as the last segment of the random request, and only during the handshake.
        /// </summary>
        private string _OFFICEID;
        private string _targetFirstName;
        private string _targetLastName;
        /// <summary>
        /// Sent unchanged as the last segment of the name search, so it must be non-null even when
        /// empty.
        /// </summary>
        private string _RecordNumber;

        public int UserID
        {
            set { _userID = value; }
        }

        public string UserName
        {
            set { _userName = value; }
        }

        public string Password
        {
            set { _password = value; }
        }

        public string targetPID
        {
            set { _targetPID = value; }
        }

        /// <summary>
        /// The result's TKEY echoes the authentication string used, so a caller can copy it back
        /// here to skip the card handshake on the next call.
        /// </summary>
        public string TKEY { get => _TKEY; set => _TKEY = value; }
        public string OFFICEPID { get => _OFFICEPID; set => _OFFICEPID = value; }
        public string OFFICECID { get => _OFFICECID; set => _OFFICECID = value; }
        public string OFFICEID { get => _OFFICEID; set => _OFFICEID = value; }
        public string targetFirstName
        {
            set { _targetFirstName = value; }
        }

        public string targetLastName
        {
            set { _targetLastName = value; }
        }
        public string RecordNumber { get => _RecordNumber; set => _RecordNumber = value; }

        /// <summary>
        /// Runs up to three GET requests in sequence, each answering JSON whose code must be "0".
        /// Every exception, including HTTP and parse failures, is caught and reported as code "1"
        /// with the exception text, so callers check code rather than catching.
        /// </summary>
        public returnResultOfPersonalInformation linkageGetPersonInformation()
        {
            // logStepInfo is reassigned before each step so the catch block can print which step
            // failed.
            string logStepInfo = "Get personal information by name from DOPA (Linkage Center)";
            Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + logStepInfo);
            returnResultOfPersonalInformation returnResult = new returnResultOfPersonalInformation();

            // The officer IDs and the authentication string start empty so the catch block can
            // still copy them into the result when a failure comes early.
            string tmpOfficePID = "";
            string tmpOfficeCID = "";

            string tmpRandomBinLength = "";
            var logResCode = "";
            var logResMessage = "";

            string tmpAuthenticationString = "";
            string tmpAuthenticationStringLength = "";

            string tmpRequestURI = "";

            string tmpRandomURI = "";
            string tmpRandom = "";
            string tmpRandomBin = "";
            string tmpRandomLength = "";
            int tmpGetValueReturn = -1;
            string tmpcardData = "";
            string tmpEncryptedData_hexstring;
            string tmpCardAnswerText;
            string tmpEncryptedData_hexstring_LENGTH;
            string tmpAuthenRetB;


            CardInterOperate cardInterOperate;
            HttpWebRequest request;

            try
            {
                // A missing setting makes Get return null, and ToString then throws inside the
                // try, which gives a code "1" result.
                string tmpBaseURI = System.Configuration.ConfigurationSettings.AppSettings.Get("ictcmsorequest").ToString();


                if (TKEY.Trim() == "")
                {
                    // 1. Get Random
                    logStepInfo = "Get Random from DOPA";
                    tmpRandomURI = tmpBaseURI + @"/ICTCMSODOPInterChange.RequestRandom.svc/ICTCMSORequestRandomService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + logStepInfo + " : Request to get Random String");
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Target PID : " + _targetPID);
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => LMS Office ID : " + _OFFICEID);

                    DOPOnLineInterfaceClassLibrary.OfficerInfoForOnLineValidationWithDOPA officerCard;
                    DOPOnLineInterfaceClassLibrary.OfficerInfoForOnLineValidationWithDOPA officerInfo;

                    officerCard = new DOPOnLineInterfaceClassLibrary.OfficerInfoForOnLineValidationWithDOPA();
                    // Reads the officer identity from the card, and its pid and cid become path
                    // segments in both handshake requests and in the search.
                    officerInfo = officerCard.getOfficerInfor();

                    tmpOfficePID = officerInfo.pid;
                    tmpOfficeCID = officerInfo.cid;

                    if (tmpOfficePID.Trim() == "" || tmpOfficeCID.Trim() == "")
                    {
                        throw new Exception("Cannot get PID from officer's card.");
                    }

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Get Random String : Office PID = " + tmpOfficePID);
                    // Builds base/.../data/{user}/{password}/{officePID}/{officeCID}/{OFFICEID},
                    // where only the user name and password are URL-escaped.
                    tmpRandomURI += Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/" + tmpOfficePID + "/" + tmpOfficeCID + "/" + _OFFICEID;

                    request = (HttpWebRequest)WebRequest.Create(tmpRandomURI);

                    using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
                    {
                        // GetResponse already throws a WebException for error statuses, so this
                        // check catches any other non-200 status that comes back as a response.
                        if (response.StatusCode != HttpStatusCode.OK)
                            throw new Exception(String.Format("Server error (HTTPS {0}: {1}).", response.StatusCode, response.StatusDescription));

                        var serializer = new System.Runtime.Serialization.Json.DataContractJsonSerializer(typeof(returnResultOfRandomProcess));
                        var objResponse = serializer.ReadObject(response.GetResponseStream());
                        returnResultOfRandomProcess jsonResponse = objResponse as returnResultOfRandomProcess;

                        // The code and message are read inside the using block but tested after
                        // it, so the response is disposed before a service error is thrown.
                        logResCode = jsonResponse.code.Trim();
                        logResMessage = jsonResponse.message.Trim();

                        tmpRandom = jsonResponse.Random.Trim();
                        tmpRandomLength = jsonResponse.RandomLength.Trim();
                        // RandomBin is the value the card signs in the PIN step and is also sent
                        // back in the authentication request.
                        tmpRandomBin = jsonResponse.RandomBin.Trim();
                        tmpRandomBinLength = jsonResponse.RandomBinLength.Trim();
                    }

                    if (logResCode != "0")
                    {
                        throw new Exception(logResCode + "; " + logResMessage);
                    }


                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Get Random String : Done");

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Verify PIN");

                    tmpGetValueReturn = -1;
                    string tmpPinMessage = "";

                    tmpcardData = "";
                    tmpEncryptedData_hexstring = "";
                    tmpCardAnswerText = "";
                    cardInterOperate = new CardInterOperate();
                    // The card verifies the officer PIN and processes tmpRandomBin; a return of 0
                    // means success, and any other value fails with the card's message.
                    tmpGetValueReturn = cardInterOperate.VerifyOfficerPin(tmpRandomBin, ref tmpPinMessage, ref tmpEncryptedData_hexstring, ref tmpCardAnswerText);

                    if (tmpGetValueReturn == 0)
                    {
                        // The length is sent as text; for example, a 512-character answer becomes
                        // the segment "512".
                        tmpEncryptedData_hexstring_LENGTH = tmpCardAnswerText.Length.ToString();
                    }
                    else
                    {
                        throw new Exception("Verify PIN Error, message = " + tmpPinMessage);
                    }

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Verify PIN : Done");

                    // 2. Send Random with CITIZEN CARD to Midleware for generate Authentication Key
                    logStepInfo = "Get Authorize from DOPA";
                    tmpRequestURI = tmpBaseURI + @"/ICTCMSODOPInterChange.RequestAuthen.svc/ICTCMSORequestAuthenticationService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + logStepInfo);
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to get Authentication");
                    // Path order is user, password, officer pid, officer cid, random bin, card
                    // answer, answer length, and only the first two segments are escaped.
                    tmpRequestURI += Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/" + tmpOfficePID + "/" + tmpOfficeCID + "/" + tmpRandomBin + "/" + tmpCardAnswerText + "/" + tmpEncryptedData_hexstring_LENGTH;

                    request = (HttpWebRequest)WebRequest.Create(tmpRequestURI);

                    using (HttpWebResponse responseAuthorize = (HttpWebResponse)request.GetResponse())
                    {
                        if (responseAuthorize.StatusCode != HttpStatusCode.OK)
                            throw new Exception(String.Format("Server error (HTTPS {0}: {1}).", responseAuthorize.StatusCode, responseAuthorize.StatusDescription));

                        var serializer = new System.Runtime.Serialization.Json.DataContractJsonSerializer(typeof(returnResultOfMSASReqIntAuthen));
                        var objResponse = serializer.ReadObject(responseAuthorize.GetResponseStream());
                        returnResultOfMSASReqIntAuthen jsonResponse = objResponse as returnResultOfMSASReqIntAuthen;


                        logResCode = jsonResponse.code.Trim();
                        logResMessage = jsonResponse.message.Trim();

                        // AuthenticationString becomes the key sent in the search and the TKEY
                        // returned to the caller.
                        tmpAuthenticationString = jsonResponse.AuthenticationString.Trim();
                        tmpAuthenticationStringLength = jsonResponse.AuthenticationStringLength.Trim();

                        tmpEncryptedData_hexstring = jsonResponse.AuthenRBUF.Trim();
                        tmpEncryptedData_hexstring_LENGTH = jsonResponse.AuthenRBUFLength.Trim();
                        tmpAuthenRetB = jsonResponse.AuthenRetB.Trim();
                    }

                    if (logResCode != "0")
                    {
                        throw new Exception(logResCode + "; " + logResMessage);
                    }

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Get Authorize from DOPA : Done");
                }
                else
                {
                    // This branch skips the officer card, the PIN and both handshake requests, so
                    // the caller must supply OFFICEPID and OFFICECID that match the reused TKEY.
                    tmpOfficePID = OFFICEPID;
                    tmpOfficeCID = OFFICECID;
                    tmpAuthenticationString = TKEY.Trim();
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Use Authorize from client");

                }
                // 3. Search for Person Information by using name
                logStepInfo = "Get personal information by name";
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + logStepInfo);

                // Both names must contain non-space text, or the search fails with code "1" before
                // any request is sent.
                if (_targetFirstName.Trim().Length > 0 && _targetLastName.Trim().Length > 0)
                {
                    tmpRequestURI = tmpBaseURI + @"/ICTCMSODOPInterChange.RequestPersonalInformationByName.svc/ICTCMSORequestPersonalInformationByNameService/data/";

                    // Unlike the handshake URLs, every segment here is URL-escaped, in the order
                    // user, password, officer pid, officer cid, key, first name, last name, record
                    // number.
                    tmpRequestURI += Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/" + Uri.EscapeDataString(tmpOfficePID.Trim()) + "/" + Uri.EscapeDataString(tmpOfficeCID.Trim()) + "/"
                    + Uri.EscapeDataString(tmpAuthenticationString.Trim()) + "/" + Uri.EscapeDataString(_targetFirstName.Trim())
                    + "/" + Uri.EscapeDataString(_targetLastName.Trim()) + "/" + Uri.EscapeDataString(_RecordNumber.Trim());

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to get Person information by name");
                }
                else
                {
                    throw new Exception("No target first name and last name !!!");
                }

                request = (HttpWebRequest)WebRequest.Create(tmpRequestURI);

                // Get Response
                logStepInfo = "Get personal information (Description) -> get response" + logStepInfo;

                using (HttpWebResponse responseAuthorize = (HttpWebResponse)request.GetResponse())
                {
                    if (responseAuthorize.StatusCode != HttpStatusCode.OK)
                        throw new Exception(String.Format("Server error (HTTPS {0}: {1}).", responseAuthorize.StatusCode, responseAuthorize.StatusDescription));

                    var serializer = new System.Runtime.Serialization.Json.DataContractJsonSerializer(typeof(returnResultOfPersonalInformation));
                    var objResponse = serializer.ReadObject(responseAuthorize.GetResponseStream());
                    returnResultOfPersonalInformation jsonResponse = objResponse as returnResultOfPersonalInformation;

                    logStepInfo = "Get personal information (Description) -> get return code and message";
                    logResCode = jsonResponse.code.Trim();
                    logResMessage = jsonResponse.message.Trim();

                    // A non-"0" service code is raised as "code; message", and the catch copies
                    // that text into the result's message.
                    if (logResCode != "0")
                    {
                        throw new Exception(logResCode + "; " + logResMessage);
                    }

                    logStepInfo = "Get personal information (Description) -> Set data";
                    // Success is reported as code "0" with an empty message, the same shape the
                    // service uses.
                    returnResult.code = "0";
                    returnResult.message = "";
                    returnResult.pid = jsonResponse.pid.Trim();
                    // Stores the found pid through the setter, so a later call on this instance
                    // logs it as the target PID.
                    targetPID = jsonResponse.pid.Trim();

                    returnResult.title = jsonResponse.title.Trim();
                    returnResult.firstName = jsonResponse.firstName.Trim();
                    returnResult.lastName = jsonResponse.lastName.Trim();
                    returnResult.gender = jsonResponse.gender.Trim();

                    String tmpDateTextBuilder = "";
                    // A date in yyyyMMdd form becomes dd/MM/yyyy, for example "25300115" gives
                    // "15/01/2530". Any other trimmed length gives "--/--/----".
                    if (jsonResponse.dateofbirth.Trim().Length == 8)
                    {
                        tmpDateTextBuilder = jsonResponse.dateofbirth.Trim().Substring(6, 2) + "/" +
                                             jsonResponse.dateofbirth.Trim().Substring(4, 2) + "/" +
                                             jsonResponse.dateofbirth.Trim().Substring(0, 4);

                        // A day or month of "00" is shown as dashes: "25300100" gives
                        // "--/01/2530", and "25300000" gives "--/--/2530". The year field is never
                        // followed by a slash, so it is left alone.
                        tmpDateTextBuilder = tmpDateTextBuilder.Replace("00/", "--/");

                        returnResult.dateofbirth = tmpDateTextBuilder;
                    }
                    else
                        returnResult.dateofbirth = "--/--/----";

                    returnResult.nationality = jsonResponse.nationality.Trim();
                    returnResult.homestatus = jsonResponse.homestatus.Trim();
                    returnResult.personstatus = jsonResponse.personstatus.Trim();

                    String tmpDateTextBuilder2 = "";
                    // moveindate goes through the same eight-digit reorder and "00" masking as the
                    // date of birth.
                    if (jsonResponse.moveindate.Trim().Length == 8)
                    {
                        tmpDateTextBuilder2 = jsonResponse.moveindate.Trim().Substring(6, 2) + "/" +
                                              jsonResponse.moveindate.Trim().Substring(4, 2) + "/" +
                                              jsonResponse.moveindate.Trim().Substring(0, 4);

                        tmpDateTextBuilder2 = tmpDateTextBuilder2.Replace("00/", "--/");

                        returnResult.moveindate = tmpDateTextBuilder2;
                    }
                    else
                        returnResult.moveindate = "--/--/----";

                    // The remaining fields are copied after trimming, so a null field in the reply
                    // throws and turns the whole result into code "1".
                    returnResult.age = jsonResponse.age.Trim();
                    returnResult.fatherpid = jsonResponse.fatherpid.Trim();
                    returnResult.motherpid = jsonResponse.motherpid.Trim();
                    returnResult.fathername = jsonResponse.fathername.Trim();
                    returnResult.mothername = jsonResponse.mothername.Trim();
                    returnResult.fathernationality = jsonResponse.fathernationality.Trim();
                    returnResult.mothernationality = jsonResponse.mothernationality.Trim();
                    returnResult.changenationality = jsonResponse.changenationality.Trim();
                    returnResult.changenationalitydate = jsonResponse.changenationalitydate.Trim();
                    returnResult.houseid = jsonResponse.houseid.Trim();
                    returnResult.housenumber = jsonResponse.housenumber.Trim();
                    returnResult.moo = jsonResponse.moo.Trim();
                    returnResult.alley = jsonResponse.alley.Trim();
                    returnResult.soi = jsonResponse.soi.Trim();
                    returnResult.road = jsonResponse.road.Trim();
                    returnResult.subdistrict = jsonResponse.subdistrict.Trim();
                    returnResult.district = jsonResponse.district.Trim();
                    returnResult.province = jsonResponse.province.Trim();

                    returnResult.genderCode = jsonResponse.genderCode.Trim();
                    returnResult.nationalityCode = jsonResponse.nationalityCode.Trim();
                    returnResult.homestatusCode = jsonResponse.homestatusCode.Trim();
                    returnResult.personstatusCode = jsonResponse.personstatusCode.Trim();

                    returnResult.englishFirstName = jsonResponse.englishFirstName.Trim();
                    returnResult.englishLastName = jsonResponse.englishLastName.Trim();
                    returnResult.englishMiddleName = jsonResponse.englishMiddleName.Trim();
                    returnResult.englishTitleName = jsonResponse.englishTitleName.Trim();

                    returnResult.pid = jsonResponse.pid.Trim();
                    // recordNumber and totalRecord come from the service reply, not from the
                    // RecordNumber that was sent.
                    returnResult.recordNumber = jsonResponse.recordNumber.Trim();
                    returnResult.totalRecord = jsonResponse.totalRecord.Trim();
                    // Returns the key actually used, whether it came from the handshake or from
                    // the caller, along with the officer IDs that go with it.
                    returnResult.TKEY = tmpAuthenticationString.Trim();
                    returnResult.OfficerPID = tmpOfficePID.Trim();
                    returnResult.OfficerCID = tmpOfficeCID.Trim();

                }
            }
            catch (Exception ex)
            {
                // Logs the last step name assigned before the failure, then the exception text.
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Process Failure !!!");
                Console.WriteLine("Step Info : " + logStepInfo);
                Console.WriteLine(ex.Message);

                // Any data copied before the failure stays in the result, but code "1" marks it as
                // failed.
                returnResult.code = "1";
                returnResult.message = ex.Message;
                // On failure, TKEY holds whatever key had been set so far. It is empty if the
                // handshake did not finish and the caller passed no TKEY.
                returnResult.TKEY = tmpAuthenticationString.Trim();
                // The officer IDs can be null when the card or caller supplied none, so they are
                // trimmed null-safely here.
                returnResult.OfficerPID = tmpOfficePID?.Trim();
                returnResult.OfficerCID = tmpOfficeCID?.Trim();
            }
            finally
            {
                // Printed whether the lookup succeeded or failed.
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Process done.");
            }
            // Always returns a result object, so outcomes are told apart only by code and message.
            return returnResult;
        }
    }
}
