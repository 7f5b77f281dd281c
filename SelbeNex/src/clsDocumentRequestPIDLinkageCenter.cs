/*
 * Fetches document request information for a target PID from a remote interchange service over
 * HTTPS and returns it with the officer token and identity used. If no token has been supplied, it
 * first reads the officer's PID and CID from a card and requests a random value. It then has the
 * card library verify the officer PIN against that random value and exchanges the result for an
 * authentication token. If a token was supplied through TKEY, it reuses OFFICEPID and OFFICECID
 * instead. Any failure becomes code "1" in the result instead of an exception.
 */
using System;
using System.Linq;
using System.IO;
using System.Net;
using System.Data.SqlClient;
using System.Configuration; 
using System.Runtime.Serialization.Json;
using SolnoTix;
using DOPOnLineInterfaceClassLibrary;
using LINKAGECENTER;

namespace SelbeNex
{
    /// <summary>
    /// The caller sets the credentials and target PID through write-only setters, and TKEY must be
    /// set before the call. TKEY, OFFICEPID and OFFICECID can be filled from an earlier result so
    /// that a repeat call skips the card and PIN steps.
    /// </summary>
    public class clsDocumentRequestPIDLinkageCenter
    {
        int _userID = 0;
        string _userName;
        string _password;
        string _targetPID;
        /// <summary>
        /// Blank or whitespace means no token yet. Any other value is sent as the token, and the
        /// card and PIN steps are skipped.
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
        /// <summary>
        /// Only the setter is public. A successful lookup overwrites this value with the PID the
        /// service returns.
        /// </summary>
        public string targetPID
        {
            set
            {
                _targetPID = value;
            }
        }
        /// <summary>
        /// linkageGetDocumentRequestPID calls Trim on this value, so a null TKEY raises an
        /// exception that the method's catch turns into a code "1" result.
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
        /// Runs up to three GET requests in sequence when there is no token (random,
        /// authentication, document), or one when a token is given. Each step updates strStepInfo
        /// so that the failure log names the stage that was reached.
        /// </summary>
        public returnResultOfIDCardRequestDocumentInformation linkageGetDocumentRequestPID()
        {
            string strStepInfo = "Get document request PID from DOPA (Linkage Center)";
            Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + strStepInfo);

            returnResultOfIDCardRequestDocumentInformation objResult = new returnResultOfIDCardRequestDocumentInformation();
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
                // A missing "ictcmsorequest" setting makes Get return null, and the ToString call
                // then throws. The outer catch reports that as code "1".
                string ict_cms_or_request = System.Configuration.ConfigurationSettings.AppSettings.Get("ictcmsorequest").ToString();
                HttpWebRequest request;
                HttpWebResponse response;
                // The random, PIN and authentication steps must run in this order, because each
                // one feeds the next. The random value is signed by the card, and the card output
                // is traded for the token.
                if (TKEY.Trim() == "")
                {
                    strStepInfo = "Get Random from DOPA";
                    strURI = ict_cms_or_request + "/ICTCMSODOPInterChange.RequestRandom.svc/ICTCMSORequestRandomService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + strStepInfo + " : Request to get Random String");
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Target PID : " + _targetPID);
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => LMS Office ID : " + _OFFICEID);
                    OfficerInfoForOnLineValidationWithDOPA objOfficer = new OfficerInfoForOnLineValidationWithDOPA();
                    OfficerInfoForOnLineValidationWithDOPA objResultX;
                    // The officer's PID and CID come from the card reader, not from the
                    // properties. They later go into every request URL and into the result.
                    objResultX = objOfficer.getOfficerInfor();
                    strPID = objResultX.pid;
                    strCID = objResultX.cid;
                    if (strPID.Trim() == "" || strCID.Trim() == "")
                    {
                        throw new Exception("Cannot get PID from officer's card.");
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Get Random String : Office PID = " + strPID);
                    // Path segments are username, password, officer PID, officer CID and office
                    // ID. Only the username and password pass through Uri.EscapeDataString.
                    strURI += Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/" + strPID + "/" + strCID + "/" + _OFFICEID;
                    // This callback is a process-wide ServicePointManager setting. It is assigned
                    // again before each request and accepts a server certificate only when there
                    // are no SSL policy errors.
                    ServicePointManager.ServerCertificateValidationCallback = (p1, p2, p3, p4) => p4 == System.Net.Security.SslPolicyErrors.None;
                    request = WebRequest.Create(strURI) as HttpWebRequest;
                    // HttpWebRequest.GetResponse throws a WebException for error statuses, so
                    // those never reach the StatusCode check. They go straight to the outer catch.
                    response = request.GetResponse() as HttpWebResponse;
                    try
                    {
                        // Check status
                        if (response.StatusCode != HttpStatusCode.OK)
                            throw new Exception(String.Format("Server error (HTTPS {0}: {1}).", response.StatusCode, response.StatusDescription));

                        // Get response
                        var serializer = new DataContractJsonSerializer(typeof(returnResultOfRandomProcess));
                        object objResponse = serializer.ReadObject(response.GetResponseStream());
                        // If the body does not deserialize to returnResultOfRandomProcess, the as
                        // cast yields null, and the next line throws inside the try.
                        returnResultOfRandomProcess jsonResponse = objResponse as returnResultOfRandomProcess;

                        // Each field is trimmed, so a missing JSON member left as null throws
                        // here.
                        strReturnCode = jsonResponse.code.Trim();
                        strResponseMsg = jsonResponse.message.Trim();
                        strRandomString = jsonResponse.Random.Trim();
                        strRandomString_Length = jsonResponse.RandomLength.Trim();
                        strRandomString_Bin = jsonResponse.RandomBin.Trim();
                        strRandomString_Bin_Length = jsonResponse.RandomBinLength.Trim();
                    }
                    finally
                    {
                        // This runs even when the status check or deserialization throws, so the
                        // response is released before the exception reaches the outer catch.
                        if (response != null) { ((IDisposable)response).Dispose(); }
                    }
                    // Only the string "0" counts as success. For any other code, the service's
                    // code and message are joined as "code; message" in the exception.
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
                    // The binary form of the random value is passed to the card. A return of 0 is
                    // success, and strPIN_RetCode receives the card output that is sent on to
                    // authentication.
                    returnValue = objDotNetLib.VerifyOfficerPin(strRandomString_Bin, ref errorMsg, ref strPINString, ref strPIN_RetCode);
                    if (returnValue == 0)
                    {
                        // The length is sent as decimal text. For example, a 16-character
                        // strPIN_RetCode gives "16".
                        strPIN_CData_Length = strPIN_RetCode.Length.ToString();
                    }
                    else
                    {
                        throw new Exception("Verify PIN Error, message = " + errorMsg);
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Verify PIN : Done");

                    strStepInfo = "Get Authorize from DOPA";
                    // The authentication URL carries username, password, officer PID, officer CID,
                    // RandomBin, the card output and its length, in that order.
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
                        // AuthenticationString becomes the token for the document request and is
                        // returned in the result for reuse. The other authentication fields are
                        // read but are not used later in this method.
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
                    // On the client-token path, the officer identity comes from the properties.
                    // These may be null, which is why the catch uses ?. on strPID and strCID.
                    strPID = OFFICEPID;
                    strCID = OFFICECID;
                    strTKey = TKEY.Trim();
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Use Authorize from client");
                }

                strStepInfo = "Get document request PID by PID";

                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + strStepInfo);

                // A blank target PID fails before any document request is made. On the token path,
                // no network call has happened at all by then.
                if (_targetPID.Trim().Length > 0)
                {
                    strURI = ict_cms_or_request + "/ICTCMSODOPInterChange.RequestIDCardRequestDocumentInformation.svc/ICTCMSORequestIDCardRequestDocumentService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to get document request for PID");
                    // This copy is only for the console. The password and the token appear as
                    // "****", and the username is left unescaped.
                    string strLogURI = strURI + _userName + "/****/" + strPID.Trim() + "/" + strCID.Trim() + "/****/" + _targetPID.Trim();
                    // The real path is username, password, officer PID, officer CID, token and
                    // target PID. Only the username and password are escaped.
                    strURI += Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password.Trim()) + "/" + strPID.Trim() + "/" + strCID.Trim() + "/" + strTKey.Trim() + "/" + _targetPID.Trim();
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request URL : " + strLogURI);
                }
                else
                {
                    throw new Exception("No targer PID !!!");
                }

                ServicePointManager.ServerCertificateValidationCallback = (p1, p2, p3, p4) => p4 == System.Net.Security.SslPolicyErrors.None;
                request = WebRequest.Create(strURI) as HttpWebRequest;
                // The new text is prepended to the previous step text, giving "Get document
                // request PID -> get responseGet document request PID by PID".
                strStepInfo = "Get document request PID -> get response" + strStepInfo;

                response = request.GetResponse() as HttpWebResponse;
                try
                {
                    // Check status
                    if (response.StatusCode != HttpStatusCode.OK)
                        throw new Exception(String.Format("Server error (HTTPS {0}: {1}).", response.StatusCode, response.StatusDescription));

                    // Convert response stream to returnResultOfIDCardRequestDocumentInformation class

                    //General Client Code Begin
                    var serializer = new DataContractJsonSerializer(typeof(returnResultOfIDCardRequestDocumentInformation));
                    object objResponse = serializer.ReadObject(response.GetResponseStream());
                    returnResultOfIDCardRequestDocumentInformation result = objResponse as returnResultOfIDCardRequestDocumentInformation;
                    //General Client Code End

                    strStepInfo = "Get document request PID -> get return code and message";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + strStepInfo);
                    strReturnCode = result.code.Trim();
                    strResponseMsg = result.message.Trim();
                    // A non-"0" code from the document service also goes to the catch, which
                    // returns it as code "1" with the message "code; message".
                    if (strReturnCode != "0")
                    {
                        throw new Exception(strReturnCode + "; " + strResponseMsg);
                    }
                    strStepInfo = "Get document request PID -> Set data";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + strStepInfo);
                    objResult.code = "0";
                    objResult.message = "";

                    strStepInfo = "Get document request PID -> Set pid";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + strStepInfo);
                    // The service's PID is stored back into _targetPID. A later call on the same
                    // instance therefore queries that value.
                    targetPID = result.pid.Trim();
                    objResult.pid = result.pid.Trim();

                    strStepInfo = "Get document request PID -> Set Item";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + strStepInfo);
                    // Item is handed over as returned, without copying or validation.
                    objResult.Item = result.Item;

                    strStepInfo = "Get document request PID -> tKey, OffierPID and OfficeCID";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + strStepInfo);
                    // The token and officer identity are returned so the caller can feed them back
                    // through TKEY, OFFICEPID and OFFICECID.
                    objResult.TKEY = strTKey.Trim();
                    objResult.OfficerPID = strPID.Trim();
                    objResult.OfficerCID = strCID.Trim();
                }
                finally
                {
                    if (response != null) { ((IDisposable)response).Dispose(); }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Process Failure !!!");
                Console.WriteLine("Step Info : " + strStepInfo);
                Console.WriteLine(ex.Message);
                // Errors are never rethrown. The caller has to check code, where "0" means success
                // and "1" means failure with ex.Message.
                objResult.code = "1";
                objResult.message = ex.Message;
                // Whatever token and officer identity were gathered before the failure are still
                // returned. On a failure during authentication, strTKey is still "".
                objResult.TKEY = strTKey.Trim();
                objResult.OfficerPID = strPID?.Trim();
                objResult.OfficerCID = strCID?.Trim();
            }
            finally
            {
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Process done.");
            }

            // On failure, objResult keeps only the fields set in the catch, and pid and Item are
            // left unset.
            return objResult;
        }
    }
}
