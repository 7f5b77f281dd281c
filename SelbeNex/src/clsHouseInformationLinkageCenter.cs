/*
 * Fetches house-registration details for one target PID from a web service whose base address
 * comes from the "ixrovikrequest" app setting, and returns them in a
 * returnResultOfHouseInformation. Callers set credentials, the target PID and TKEY (plus
 * OFFICEPID, OFFICECID and OFFICEID as needed) through the write-mostly properties, then call
 * linkageGetHouseInformation. When TKEY is blank the method reads the officer's card, requests a
 * random value, has the card verify the PIN and produce exchange data, then requests an
 * authorization string; otherwise it reuses TKEY with the supplied officer ids. Either path ends
 * with the house-information request, and every outcome is reported through the result's code
 * rather than thrown.
 */
using System;
using System.Linq;
using System.Net;
using SolnoTix;

namespace SelbeNex
{
    public class clsHouseInformationLinkageCenter
    {
        private int _userID = 0;

        public int UserID
        {
            set { _userID = value; }
        }
        /// <summary>
        /// Percent-escaped and sent as a path segment in every request URL; a null value makes
        /// Uri.EscapeDataString throw, which ends in the catch with code "1".
        /// </summary>
        private string _userName;

        public string UserName
        {
            set { _userName = value; }
        }
        /// <summary>
        /// Sent escaped in all three request URLs; only the house-information request trims it
        /// first.
        /// </summary>
        private string _password;

        public string Password
        {
            set { _password = value; }
        }
        /// <summary>
        /// Required: a null, empty or whitespace-only value stops the call before the
        /// house-information request with code "1".
        /// </summary>
        private string _targetPID;

        public string targetPID
        {
            set { _targetPID = value; }
        }
        /// <summary>
        /// Selects the flow: blank means full card authentication, non-blank is used as the
        /// authorization string. It must be set before the call, because a null value throws at the
        /// first Trim and ends in the catch.
        /// </summary>
        private string _TKEY;

        public string TKEY
        {
            set { _TKEY = value; }
            get { return _TKEY; }
        }
        /// <summary>
        /// Read only when TKEY is non-blank, as the officer PID for the house-information request.
        /// </summary>
        private string _OFFICEPID;

        public string OFFICEPID
        {
            set { _OFFICEPID = value; }
            get { return _OFFICEPID; }
        }
        /// <summary>
        /// Read only when TKEY is non-blank, as the officer CID for the house-information request.
        /// </summary>
        private string _OFFICECID;

        public string OFFICECID
        {
            set { _OFFICECID = value; }
            get { return _OFFICECID; }
        }
        /// <summary>
        /// Appended unescaped as the last segment of the random request and not used elsewhere in
        /// the method.
        /// </summary>
        private string _OFFICEID;

        public string OFFICEID
        {
            set { _OFFICEID = value; }
            get { return _OFFICEID; }
        }

        /// <summary>
        /// Runs the steps strictly in order, because each request needs values from the one before
        /// it. The random request returns RandomBin, the card turns it into encrypted exchange
        /// data, and the authentication request turns that into the authorization string the house
        /// request needs.
        /// </summary>
        public returnResultOfHouseInformation linkageGetHouseInformation()
        {
            // Holds the label of the step in progress; the catch prints it, so a failure log shows
            // which stage was running.
            String _oldProcess = "Get personal information from DOPA (Linkage Center)";

            Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + _oldProcess);

            returnResultOfHouseInformation _returnValue = new returnResultOfHouseInformation();

            // Start as empty strings so the catch can return them even when the failure comes
            // before they are filled.
            System.String _officerPID = "";
            System.String _officerCID = "";

            System.String _targetURL = "";
            // Among the values below, only _randombin, _encryptExchangebin, its length and
            // _authorizeString are used in a later request.
            System.String _randomData = "";
            System.String _randomDataLength = "";
            System.String _randombin = "";
            System.String _randombinlength = "";
            System.String _encryptExchangebin = "";
            System.String _encryptExchangebinLength = "";
            System.String _exchangebin = "";
            System.String _exchangebinLength = "";
            System.String _authorizeString = "";
            System.String _authorizeStringLength = "";
            System.String _authenRBUF = "";
            System.String _authenRBUFLength = "";
            System.String _authenRetB = "";

            returnResultOfHouseInformation _returnData;

            string _exception_code = "";
            string _exception_message = "";

            try
            {
                // AppSettings.Get returns null for a missing key, so ToString throws here and the
                // call ends with code "1".
                System.String _SERVICEURL = System.Configuration.ConfigurationSettings.AppSettings.Get("ixrovikrequest").ToString();

                // A blank TKEY means no authorization from an earlier call is available, so the
                // card flow below must obtain one.
                if (TKEY.Trim().Equals(""))
                {
                    _oldProcess = "Get Random from DOPA";
                    _targetURL = _SERVICEURL + "/IXROVIKDOPInterChange.RequestRandom.svc/IXROVIKRequestRandomService/data/";

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + _oldProcess + " : Request to get Random String");

                    DOPOnLineInterfaceClassLibrary.OfficerInfoForOnLineValidationWithDOPA _SCard = new DOPOnLineInterfaceClassLibrary.OfficerInfoForOnLineValidationWithDOPA();

                    DOPOnLineInterfaceClassLibrary.OfficerInfoForOnLineValidationWithDOPA officerCard;
                    // The PID and CID read from the officer's card identify the officer in both
                    // the random and authentication requests.
                    officerCard = _SCard.getOfficerInfor();

                    _officerPID = officerCard.pid;
                    _officerCID = officerCard.cid;

                    // Both ids are required because each appears as a URL segment in the next two
                    // requests.
                    if ((_officerPID.Trim().Equals("")) || (_officerCID.Trim().Equals("")))
                    {
                        throw new Exception("Cannot get PID from officer's card.");
                    }

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Get Random String : Office PID = " + _officerPID);

                    // Builds base + "/...RequestRandom.svc/.../data/" +
                    // user/password/officerPID/officerCID/OFFICEID; only the user name and
                    // password are escaped here.
                    _targetURL = _targetURL + Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/" + _officerPID + "/" + _officerCID + "/" + _OFFICEID;

                    // ServicePointManager is static, so this callback applies to every HTTPS
                    // request in the process. It accepts a certificate only when there are no SSL
                    // policy errors, and it is reassigned before each request.
                    System.Net.ServicePointManager.ServerCertificateValidationCallback = delegate(System.Object obj, System.Security.Cryptography.X509Certificates.X509Certificate certificate, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors errors)
                    {
                        return (errors == System.Net.Security.SslPolicyErrors.None);
                    };

                    System.Net.HttpWebRequest _request = System.Net.WebRequest.Create(_targetURL) as System.Net.HttpWebRequest;

                    // GetResponse throws WebException for error statuses; the check below also
                    // rejects success statuses other than 200, such as 204.
                    using (System.Net.HttpWebResponse _response = _request.GetResponse() as System.Net.HttpWebResponse)
                    {
                        if (_response.StatusCode != System.Net.HttpStatusCode.OK)
                            throw new Exception(string.Format("Server error (HTTPS {0}: {1}).", _response.StatusCode, _response.StatusDescription));

                        System.Runtime.Serialization.Json.DataContractJsonSerializer serializer = new System.Runtime.Serialization.Json.DataContractJsonSerializer(typeof(returnResultOfRandomProcess));
                        // The JSON body is mapped onto returnResultOfRandomProcess; a field
                        // missing from the body stays null and throws at its Trim.
                        object objResponse = serializer.ReadObject(_response.GetResponseStream());

                        returnResultOfRandomProcess output = objResponse as returnResultOfRandomProcess;

                        _exception_code = output.code.Trim();
                        _exception_message = output.message.Trim();
                        _randomData = output.Random.Trim();
                        _randomDataLength = output.RandomLength.Trim();
                        _randombin = output.RandomBin.Trim();
                        _randombinlength = output.RandomBinLength.Trim();
                    }

                    // The service reports its own result in code, where "0" is success; any other
                    // value is rethrown as "code; message" so it reaches the caller's message.
                    if (!_exception_code.Equals("0"))
                    {
                        throw new Exception(_exception_code + "; " + _exception_message);
                    }

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Get Random String : Done");

                    //VERIFY PIN WITH SMARTCARD before get authentication string.
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Verify PIN");

                    int _retVerifyPIN = -1;
                    String _retMessage = "";
                    _exchangebin = "";
                    _encryptExchangebin = "";

                    LINKAGECENTER.CardInterOperate _cardInterOperate = new LINKAGECENTER.CardInterOperate();

                    // The card call takes RandomBin and fills the message, exchange data and
                    // encrypted exchange data through ref parameters. A return of 0 is success.
                    _retVerifyPIN = _cardInterOperate.VerifyOfficerPin(_randombin, ref _retMessage, ref _exchangebin, ref _encryptExchangebin);

                    if (_retVerifyPIN == 0)
                    {
                        // The length is sent as decimal text; for example a 256-character
                        // encrypted value gives "256" as the last URL segment.
                        _encryptExchangebinLength = _encryptExchangebin.Length.ToString();
                    }
                    else
                    {
                        throw new Exception("Verify PIN Error, message = " + _retMessage);
                    }

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Verify PIN : Done");

                    _oldProcess = "Get Authorize from DOPA";

                    _targetURL = _SERVICEURL + "/IXROVIKDOPInterChange.RequestAuthen.svc/IXROVIKRequestAuthenticationService/data/";

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + _oldProcess);

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to get Authentication");

                    // Sends RandomBin and the card's encrypted exchange data back unescaped,
                    // alongside the credentials and officer ids.
                    _targetURL = _targetURL + Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/" + _officerPID + "/" + _officerCID + "/" +
                        _randombin + "/" + _encryptExchangebin + "/" + _encryptExchangebinLength;

                    System.Net.ServicePointManager.ServerCertificateValidationCallback = delegate(System.Object obj, System.Security.Cryptography.X509Certificates.X509Certificate certificate, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors errors)
                    {
                        return (errors == System.Net.Security.SslPolicyErrors.None);
                    };

                    _request = System.Net.WebRequest.Create(_targetURL) as System.Net.HttpWebRequest;

                    using (System.Net.HttpWebResponse _response = _request.GetResponse() as System.Net.HttpWebResponse)
                    {
                        if (_response.StatusCode != System.Net.HttpStatusCode.OK)
                            throw new Exception(string.Format("Server error (HTTPS {0}: {1}).", _response.StatusCode, _response.StatusDescription));

                        // Deserializes into returnResultOfMSASReqIntAuthen. Of its fields, only
                        // AuthenticationString is used in a later request, as the authorization
                        // for the house request.
                        System.Runtime.Serialization.Json.DataContractJsonSerializer serializer = new System.Runtime.Serialization.Json.DataContractJsonSerializer(typeof(returnResultOfMSASReqIntAuthen));
                        object objResponse = serializer.ReadObject(_response.GetResponseStream());

                        returnResultOfMSASReqIntAuthen output = objResponse as returnResultOfMSASReqIntAuthen;

                        _exception_code = output.code.Trim();
                        _exception_message = output.message.Trim();
                        _authorizeString = output.AuthenticationString.Trim();
                        _authorizeStringLength = output.AuthenticationStringLength.Trim();
                        _authenRBUF = output.AuthenRBUF.Trim();
                        _authenRBUFLength = output.AuthenRBUFLength.Trim();
                        _authenRetB = output.AuthenRetB.Trim();
                    }

                    // Same convention as the random step: a non-"0" code aborts before any house
                    // lookup is attempted.
                    if (!_exception_code.Equals("0"))
                    {
                        throw new Exception(_exception_code + "; " + _exception_message);
                    }

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Get Authorize from DOPA : Done");
                }
                else
                {
                    // Reuse path: no card read or PIN check. OFFICEPID or OFFICECID left null
                    // causes a throw at Trim when the house URL is built.
                    _officerPID = OFFICEPID;
                    _officerCID = OFFICECID;
                    _authorizeString = TKEY.Trim();

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Use Authorize from client");
                }

                _oldProcess = "Get House information (Description) by PID";

                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + _oldProcess);

                // An empty target is rejected here, before the request is built or the network is
                // touched.
                if (_targetPID.Trim().Length > 0)
                {
                    _targetURL = _SERVICEURL + "/IXROVIKDOPInterChange.RequestHouseInformation.svc/IXROVIKRequestHouseInformationService/data/";

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to get House information");

                    // Unlike the earlier requests, every segment here is escaped, and all but the
                    // user name are trimmed first.
                    _targetURL = _targetURL + Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password.Trim()) + "/" + Uri.EscapeDataString(_officerPID.Trim()) + "/" + Uri.EscapeDataString(_officerCID.Trim()) + "/" +
                        Uri.EscapeDataString(_authorizeString.Trim()) + "/" + Uri.EscapeDataString(_targetPID.Trim());
                }
                else
                {
                    throw new Exception("No targer PID !!!");
                }

                System.Net.ServicePointManager.ServerCertificateValidationCallback = delegate(System.Object obj, System.Security.Cryptography.X509Certificates.X509Certificate certificate, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors errors)
                {
                    return (errors == System.Net.Security.SslPolicyErrors.None);
                };

                System.Net.HttpWebRequest _request2 = System.Net.WebRequest.Create(_targetURL) as System.Net.HttpWebRequest;

                _oldProcess = "Get House Information -> Request webservice";

                // The response uses the same status handling as the earlier requests: error
                // statuses throw from GetResponse, and any other non-200 status is rejected below.
                using (System.Net.HttpWebResponse _response = _request2.GetResponse() as System.Net.HttpWebResponse)
                {
                    if (_response.StatusCode != System.Net.HttpStatusCode.OK)
                        throw new Exception(string.Format("Server error (HTTPS {0}: {1}).", _response.StatusCode, _response.StatusDescription));

                    System.Runtime.Serialization.Json.DataContractJsonSerializer serializer = new System.Runtime.Serialization.Json.DataContractJsonSerializer(typeof(returnResultOfHouseInformation));
                    object objResponse = serializer.ReadObject(_response.GetResponseStream());
                    // The deserialized object serves both for checking the service code and as the
                    // source of the fields copied on success.
                    _returnData = objResponse as returnResultOfHouseInformation;

                    _oldProcess = "Get House Information -> Set return code";

                    String _rtc = "";
                    String _rtm = "";

                    _rtc = _returnData.code.Trim();
                    _rtm = _returnData.message.Trim();

                    // Only code "0" copies data; the result is a fresh object with trimmed values,
                    // and any null field in the response throws at its Trim.
                    if (_rtc == "0")
                    {
                        Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + _oldProcess);

                        _returnValue.code = "0";
                        _returnValue.message = "";

                        _returnValue.HouseID = _returnData.HouseID.Trim();
                        _returnValue.DepartmentName = _returnData.DepartmentName.Trim();
                        _returnValue.DepartmentNameCode = _returnData.DepartmentNameCode.Trim();
                        _returnValue.HouseNumber = _returnData.HouseNumber.Trim();
                        _returnValue.Moo = _returnData.Moo.Trim();
                        _returnValue.Alley = _returnData.Alley.Trim();
                        _returnValue.AlleyCode = _returnData.AlleyCode.Trim();
                        _returnValue.Soi = _returnData.Soi.Trim();
                        _returnValue.SoiCode = _returnData.SoiCode.Trim();
                        _returnValue.Road = _returnData.Road.Trim();
                        _returnValue.RoadCode = _returnData.RoadCode.Trim();
                        _returnValue.Subdistrict = _returnData.Subdistrict.Trim();
                        _returnValue.SubdistrictCode = _returnData.SubdistrictCode.Trim();
                        _returnValue.District = _returnData.District.Trim();
                        _returnValue.DistrictCode = _returnData.DistrictCode.Trim();
                        _returnValue.Province = _returnData.Province.Trim();
                        _returnValue.ProvinceCode = _returnData.ProvinceCode.Trim();
                        _returnValue.HouseType = _returnData.HouseType.Trim();
                        _returnValue.HouseTypeCode = _returnData.HouseTypeCode.Trim();
                        _returnValue.BuildingApproveDate = _returnData.BuildingApproveDate.Trim();
                        _returnValue.ExpireDate = _returnData.ExpireDate.Trim();
                        _returnValue.HousingName = _returnData.HousingName.Trim();
                        _returnValue.BuildingName = _returnData.BuildingName.Trim();
                        _returnValue.BuildingLocation = _returnData.BuildingLocation.Trim();
                        _returnValue.ZipCode = _returnData.ZipCode.Trim();
                        _returnValue.HouseManner = _returnData.HouseManner.Trim();
                        _returnValue.HouseSize = _returnData.HouseSize.Trim();
                        _returnValue.LivingSize = _returnData.LivingSize.Trim();
                        _returnValue.LandHoldingDocument = _returnData.LandHoldingDocument.Trim();
                        _returnValue.LandHoldingNumber = _returnData.LandHoldingNumber.Trim();
                        _returnValue.LandHoldingSize = _returnData.LandHoldingSize.Trim();
                        _returnValue.TelephoneNumber = _returnData.TelephoneNumber.Trim();
                        _returnValue.DocumentNumberOfApproval = _returnData.DocumentNumberOfApproval.Trim();
                        _returnValue.CommunityName = _returnData.CommunityName.Trim();
                        // Returned so the caller can pass it back through the TKEY property and
                        // skip the card and PIN steps on the next call.
                        _returnValue.TKEY = _authorizeString.Trim();
                        _returnValue.OfficerPID = _officerPID.Trim();
                        _returnValue.OfficerCID = _officerCID.Trim();
                    }
                    else
                    {
                        // A non-"0" service code is turned into an exception so the catch fills
                        // the failure result the same way as for network or card errors.
                        throw new Exception(_rtc + "; " + _rtm);
                    }
                }

            }
            catch (Exception ex)
            {
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Process Failure !!!");
                Console.WriteLine("Step Info : " + _oldProcess);
                Console.WriteLine(ex.Message);

                // Code "1" marks any failure; the message carries the exception text, such as a
                // service "code; message" pair or an HTTP status.
                _returnValue.code = "1";
                _returnValue.message = ex.Message;
                // _authorizeString is still empty when the failure came before an authorization
                // string was obtained, so the caller gets a blank TKEY.
                _returnValue.TKEY = _authorizeString.Trim();
                // The null-conditional is needed because on the reuse path these copy OFFICEPID
                // and OFFICECID, which may be null.
                _returnValue.OfficerPID = _officerPID?.Trim();
                _returnValue.OfficerCID = _officerCID?.Trim();
            }
            finally
            {
                // Logged on success and on failure alike, marking the end of the call in the
                // console output.
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Process done.");
            }

            // The caller checks code: "0" with the house fields filled, or "1" with a message.
            return _returnValue;
        }
    }
}
