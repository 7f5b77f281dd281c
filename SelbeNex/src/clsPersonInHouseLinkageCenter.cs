/*
 * Fetches the list of people in the house of a target PID from a remote interchange service over
 * HTTPS. It returns the list and its total along with the officer token and identity. Without a
 * supplied token, it reads the officer's PID and CID from a card, requests a random value, has the
 * card verify the PIN against it and trades the card output for a token. With TKEY set, it uses
 * OFFICEPID and OFFICECID directly. Failures are reported as code "1" in the result, not thrown.
 */
using System;
using System.Linq;
using System.IO;
using System.Net;
using System.Data.SqlClient;
using System.Runtime.Serialization.Json;
using SolnoTix;
using DOPOnLineInterfaceClassLibrary;
using LINKAGECENTER;

namespace SelbeNex
{
    /// <summary>
    /// The caller sets the credentials, target PID and TKEY before calling linkageGetPersonInHouse.
    /// A token and officer identity taken from a previous result can be passed back to skip the
    /// card steps.
    /// </summary>
    public class clsPersonInHouseLinkageCenter
    {
        int _userID = 0;
        string _userName;
        string _password;
        string _targetPID;
        /// <summary>
        /// This is empty or whitespace when the card, PIN and authentication steps must run first.
        /// </summary>
        string _TKEY;
        string _OFFICEPID;
        string _OFFICECID;
        string _OFFICEID;
        public int UserID
        {
            set
            {
                _userID = value;
            }
        }
        public string UserName
        {
            set
            {
                _userName = value;
            }
        }
        public string Password
        {
            set
            {
                _password = value;
            }
        }
        public string targetPID
        {
            set
            {
                _targetPID = value;
            }
        }
        /// <summary>
        /// This is read with Trim, so it must not be null. A null value ends the call with code
        /// "1".
        /// </summary>
        public string TKEY
        {
            get
            {
                return _TKEY;
            }
            set
            {
                _TKEY = value;
            }
        }
        public string OFFICEPID
        {
            get
            {
                return _OFFICEPID;
            }
            set
            {
                _OFFICEPID = value;
            }
        }
        public string OFFICECID
        {
            get
            {
                return _OFFICECID;
            }
            set
            {
                _OFFICECID = value;
            }
        }
        public string OFFICEID
        {
            get
            {
                return _OFFICEID;
            }
            set
            {
                _OFFICEID = value;
            }
        }
        /// <summary>
        /// The call makes one or three sequential GET requests, depending on whether TKEY is blank.
        /// strStepInfo tracks the current stage for the failure log.
        /// </summary>
        public returnResultOfPersonalInHouse linkageGetPersonInHouse()
        {
            string strStepInfo = "Get person in house from DOPA (Linkage Center)";
            Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + strStepInfo);

            returnResultOfPersonalInHouse objResult = new returnResultOfPersonalInHouse();
            string strPID = "", strCID = "", strRandomString = "", strRandomString_Length = "", strRandomString_Bin = "", strRandomString_Bin_Length = "", strPINString = "";
            string strTKey = "", strTKey_Length = "", strTK_RBUF = "", strTK_RBUF_Length = "", strTK_RT_B = "";
            string strPIN_CData = "", strPIN_CData_Length = "", strPIN_RetCode = "";
            string strURI;
            string strReturnCode = "", strResponseMsg = "";
            strPINString = "";
            strPIN_CData = "";
            strPIN_CData_Length = "";
            //Get Path

            try
            {
                // This is the base address for all requests. If it is missing, the call fails with
                // code "1".
                string ict_cms_or_request = System.Configuration.ConfigurationSettings.AppSettings.Get("ictcmsorequest").ToString();
                HttpWebRequest request;
                HttpWebResponse response;
                // A blank token forces the full chain: random value, PIN verification, then the
                // authentication token.
                if (TKEY.Trim() == "")
                {
                    strStepInfo = "Get Random from DOPA";
                    strURI = ict_cms_or_request + "/ICTCMSODOPInterChange.RequestRandom.svc/ICTCMSORequestRandomService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + strStepInfo + " : Request to get Random String");
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Target PID : " + _targetPID);
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => LMS Office ID : " + _OFFICEID);
                    OfficerInfoForOnLineValidationWithDOPA objOfficer = new OfficerInfoForOnLineValidationWithDOPA();
                    OfficerInfoForOnLineValidationWithDOPA objResultX;
                    // The officer's PID and CID are read from the card. Both must be non-blank, or
                    // the chain stops before any request.
                    objResultX = objOfficer.getOfficerInfor();
                    strPID = objResultX.pid;
                    strCID = objResultX.cid;
                    if (strPID.Trim() == "" || strCID.Trim() == "")
                    {
                        throw new Exception("Cannot get PID from officer's card.");
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Get Random String : Office PID = " + strPID);
                    // The random request path is username, password, officer PID, officer CID and
                    // office ID. Only the first two are escaped.
                    strURI += Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/" + strPID + "/" + strCID + "/" + _OFFICEID;
                    // The global certificate callback is reset before each request. It accepts a
                    // certificate only when there are no SSL policy errors.
                    ServicePointManager.ServerCertificateValidationCallback = (p1, p2, p3, p4) => p4 == System.Net.Security.SslPolicyErrors.None;
                    request = WebRequest.Create(strURI) as HttpWebRequest;
                    // Error HTTP statuses make GetResponse throw a WebException, and the outer
                    // catch reports it.
                    response = request.GetResponse() as HttpWebResponse;
                    try
                    {
                        // Check status
                        if (response.StatusCode != HttpStatusCode.OK)
                            throw new Exception(String.Format("Server error (HTTPS {0}: {1}).", response.StatusCode, response.StatusDescription));

                        // Get response
                        var serializer = new DataContractJsonSerializer(typeof(returnResultOfRandomProcess));
                        // The JSON body is mapped to returnResultOfRandomProcess. A mismatch gives
                        // null through the as cast, and the following lines then throw.
                        object objResponse = serializer.ReadObject(response.GetResponseStream());
                        returnResultOfRandomProcess jsonResponse = objResponse as returnResultOfRandomProcess;

                        // A null string field in the response throws on Trim, inside the try.
                        strReturnCode = jsonResponse.code.Trim();
                        strResponseMsg = jsonResponse.message.Trim();
                        strRandomString = jsonResponse.Random.Trim();
                        strRandomString_Length = jsonResponse.RandomLength.Trim();
                        strRandomString_Bin = jsonResponse.RandomBin.Trim();
                        strRandomString_Bin_Length = jsonResponse.RandomBinLength.Trim();
                    }
                    finally
                    {
                        if (response != null) { ((IDisposable)response).Dispose(); }
                    }
                    // A code other than "0" stops the chain with "code; message".
                    if (strReturnCode != "0")
                    {
                        throw new Exception(strReturnCode + "; " + strResponseMsg);
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Get Random String : Done");

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Verify PIN");
                    int returnValue = -1;
                    String errorMsg = "";
                    strPINString = "";
                    strPIN_RetCode = "";
                    CardInterOperate objDotNetLib = new CardInterOperate();
                    // Verification uses the binary random value. Any return other than 0 aborts
                    // with the library's error message.
                    returnValue = objDotNetLib.VerifyOfficerPin(strRandomString_Bin, ref errorMsg, ref strPINString, ref strPIN_RetCode);
                    if (returnValue == 0)
                    {
                        // For example, a 16-character card output is sent with the length "16".
                        strPIN_CData_Length = strPIN_RetCode.Length.ToString();
                    }
                    else
                    {
                        throw new Exception("Verify PIN Error, message = " + errorMsg);
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Verify PIN : Done");

                    strStepInfo = "Get Authorize from DOPA";
                    // The authentication path continues with RandomBin, the card output and its
                    // length after the credentials and officer identity.
                    strURI = ict_cms_or_request + "/ICTCMSODOPInterChange.RequestAuthen.svc/ICTCMSORequestAuthenticationService/data/";

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + strStepInfo);
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to get Authentication");

                    //Get Data From Web Service
                    strURI += Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/" + strPID + "/" + strCID + "/" + strRandomString_Bin + "/" + strPIN_RetCode + "/" + strPIN_CData_Length;
                    ServicePointManager.ServerCertificateValidationCallback = (p1, p2, p3, p4) => p4 == System.Net.Security.SslPolicyErrors.None;
                    request = WebRequest.Create(strURI) as HttpWebRequest;
                    response = request.GetResponse() as HttpWebResponse;
                    try
                    {
                        // Check status
                        if (response.StatusCode != HttpStatusCode.OK)
                            throw new Exception(String.Format("Server error (HTTPS {0}: {1}).", response.StatusCode, response.StatusDescription));

                        // Get response
                        var serializer = new DataContractJsonSerializer(typeof(returnResultOfMSASReqIntAuthen));
                        object objResponse = serializer.ReadObject(response.GetResponseStream());
                        returnResultOfMSASReqIntAuthen jsonResponse = objResponse as returnResultOfMSASReqIntAuthen;

                        strReturnCode = jsonResponse.code.Trim();
                        strResponseMsg = jsonResponse.message.Trim();
                        // The returned AuthenticationString is the token used for the lookup and
                        // handed back in the result.
                        strTKey = jsonResponse.AuthenticationString.Trim();
                        strTKey_Length = jsonResponse.AuthenticationStringLength.Trim();
                        strTK_RBUF = jsonResponse.AuthenRBUF.Trim();
                        strTK_RBUF_Length = jsonResponse.AuthenRBUFLength.Trim();
                        strTK_RT_B = jsonResponse.AuthenRetB.Trim();
                    }
                    finally
                    {
                        if (response != null) { ((IDisposable)response).Dispose(); }
                    }
                    if (strReturnCode != "0")
                    {
                        throw new Exception(strReturnCode + "; " + strResponseMsg);
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Get Authorize from DOPA : Done");
                }
                else
                {
                    // Here the officer identity and token come from the caller and are not checked
                    // against a card.
                    strPID = OFFICEPID;
                    strCID = OFFICECID;
                    strTKey = TKEY.Trim();
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Use Authorize from client");
                }

                strStepInfo = "Get person in house by PID";

                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + strStepInfo);

                // The target PID must be non-blank after trimming, or the call fails with "No
                // targer PID !!!".
                if (_targetPID.Trim().Length > 0)
                {
                    strURI = ict_cms_or_request + "/ICTCMSODOPInterChange.RequestPersonalInHouse.svc/ICTCMSORequestPersonalInHouseService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to get Person in house");
                    // This log-only URL hides the password and the token as "****".
                    string strLogURI = strURI + _userName + "/****/" + strPID.Trim() + "/" + strCID.Trim() + "/****/" + _targetPID.Trim();
                    // The lookup path is username, password, officer PID, officer CID, token and
                    // target PID.
                    strURI += Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password.Trim()) + "/" + strPID.Trim() + "/" + strCID.Trim() + "/" + strTKey.Trim() + "/" + _targetPID.Trim();
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request URL : " + strLogURI);
                }
                else
                {
                    throw new Exception("No targer PID !!!");
                }

                #region "http request and return statement commands"

                ServicePointManager.ServerCertificateValidationCallback = (p1, p2, p3, p4) => p4 == System.Net.Security.SslPolicyErrors.None;
                request = WebRequest.Create(strURI) as HttpWebRequest;
                // Prepending gives "Get person in house -> get responseGet person in house by
                // PID".
                strStepInfo = "Get person in house -> get response" + strStepInfo;

                // The response is disposed in the finally even when the checks below throw.
                response = request.GetResponse() as HttpWebResponse;
                try
                {
                    // Check status
                    if (response.StatusCode != HttpStatusCode.OK)
                        throw new Exception(String.Format("Server error (HTTPS {0}: {1}).", response.StatusCode, response.StatusDescription));

                    // Convert response stream to returnResultOfPersonalInHouse class

                    //General Client Code Begin
                    var serializer = new DataContractJsonSerializer(typeof(returnResultOfPersonalInHouse));
                    object objResponse = serializer.ReadObject(response.GetResponseStream());
                    returnResultOfPersonalInHouse result = objResponse as returnResultOfPersonalInHouse;
                    //General Client Code End
                    strStepInfo = "Get person in house -> get return code and message";
                    // Only "0" is success. Any other code becomes an exception caught below.
                    strReturnCode = result.code.Trim();
                    strResponseMsg = result.message.Trim();
                    if (strReturnCode != "0")
                    {
                        throw new Exception(strReturnCode + "; " + strResponseMsg);
                    }
                    strStepInfo = "Get person in house -> Set data";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + strStepInfo);
                    objResult.code = "0";
                    objResult.message = "";
                    // The returned PID replaces _targetPID for later calls on this instance.
                    targetPID = result.PID.Trim();
                    objResult.PID = result.PID.Trim();
                    // The list and total are passed through as the service returned them.
                    objResult.PersonalInHouseList = result.PersonalInHouseList;
                    objResult.total = result.total;
                    // The token and officer identity are returned so a later call can reuse them
                    // through TKEY, OFFICEPID and OFFICECID.
                    objResult.TKEY = strTKey.Trim();
                    objResult.OfficerPID = strPID.Trim();
                    objResult.OfficerCID = strCID.Trim();
                }
                finally
                {
                    if (response != null) { ((IDisposable)response).Dispose(); }
                }
                #endregion
            }
            catch (Exception ex)
            {
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Process Failure !!!");
                Console.WriteLine("Step Info : " + strStepInfo);
                Console.WriteLine(ex.Message);
                // No exception leaves the method. Callers must check code, which is "1" with
                // ex.Message on any failure.
                objResult.code = "1";
                objResult.message = ex.Message;
                // The token and officer identity reached so far are kept even on failure. strPID
                // and strCID use ?. because the client properties may be null.
                objResult.TKEY = strTKey.Trim();
                objResult.OfficerPID = strPID?.Trim();
                objResult.OfficerCID = strCID?.Trim();
            }
            finally
            {
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Process done.");
            }

            // On failure, PID, PersonalInHouseList and total stay unset.
            return objResult;
        }
    }
}
