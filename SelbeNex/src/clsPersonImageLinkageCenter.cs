/*
 * Fetches a person's image and MIME type from a remote service whose base URL comes from the
 * "ictcmsorequest" app setting, and returns them in a returnResultOfPersonalImage. The two classes
 * run the same chain of GET requests, with every parameter carried as a URL path segment. When
 * TKEY is blank, the chain first reads the officer's pid and cid and requests a random value. It
 * then passes RandomBin to VerifyOfficerPin to get a PIN buffer and exchanges these for an
 * authentication string. If TKEY is set, those steps are skipped and the client's token and
 * officer IDs are used instead. The last request fetches the image by document number in the first
 * class or by PID in the second, and any exception is folded into a result with code "1".
 */
using System;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Cache;
using System.Runtime.Serialization.Json;
using System.IO;
using LINKAGECENTER;
using DOPOnLineInterfaceClassLibrary;

namespace SelbeNex
{
    /// <summary>
    /// Holds the credentials, an optional reusable token and the ID request document number for one
    /// image lookup. Set the properties first, then call linkageGetPersonImage, which reads them
    /// only through the backing fields and properties.
    /// </summary>
    public class clsPersonImageLinkageCenter
    {
        #region ------------- Field -------------

        private int _userID = 0;
        private string _userName;
        /// <summary>
        /// Sent, escaped, as the second path segment of every request URL the method builds.
        /// </summary>
        private string _password;

        private string _targetPID;
        /// <summary>
        /// Checked with IsNullOrWhiteSpace only after authentication, so a blank value still costs
        /// the random, PIN and authentication round trips before the call fails with "No targer ID
        /// request document number !!!".
        /// </summary>
        private string _targetIDRequestDocumentNumber;

        private string _TKEY;       // use authentication key from client
        private string _OFFICEPID;  // use office pid from client
        private string _OFFICECID;  // use office cid from client

        /// <summary>
        /// Sent only in the random request, as its last path segment; the authentication and image
        /// requests do not carry it.
        /// </summary>
        private string _OFFICEID;   // use office code that call ICT CMSO service

        #endregion ------------- Field -------------

        #region ------------- Properties --------------
        public int UserID
        {
            set { _userID = value; }
        }

        /// <summary>
        /// Write-only; it is read back through the field when URLs are built. A null name makes
        /// Uri.EscapeDataString throw, and the call then ends with code "1".
        /// </summary>
        public string UserName
        {
            set { _userName = value; }
        }

        public string Password
        {
            set { _password = value; }
        }

        /// <summary>
        /// In this class the value is only logged. linkageGetPersonImage also overwrites it with
        /// the PID the service returns.
        /// </summary>
        public string targetPID
        {
            set { _targetPID = value; }
        }

        public string targetIDRequestDocumentNumber
        {
            set { _targetIDRequestDocumentNumber = value; }
        }

        /// <summary>
        /// A blank or whitespace value selects the full random, PIN and authentication path, and a
        /// non-blank one is used directly as the token. Null makes TKEY.Trim() throw inside the
        /// try, so the call returns code "1" without any request.
        /// </summary>
        public string TKEY
        {
            get { return _TKEY; }
            set { _TKEY = value; }
        }

        /// <summary>
        /// Read only when TKEY is non-blank. Otherwise the method reads the officer IDs itself and
        /// ignores this value.
        /// </summary>
        public string OFFICEPID
        {
            get { return _OFFICEPID; }
            set { _OFFICEPID = value; }
        }

        public string OFFICECID
        {
            get { return _OFFICECID; }
            set { _OFFICECID = value; }
        } 

        public string OFFICEID
        {
            get { return _OFFICEID; }
            set { _OFFICEID = value; }
        } 
        
        #endregion ------------- Properties --------------

        #region ------------- Methods -------------
        /// <summary>
        /// Runs the chain in order, because each stage consumes the previous one's output:
        /// RandomBin feeds the PIN check, the PIN buffer feeds authentication, and the
        /// authentication string feeds the image request. Each response's code must be "0" before
        /// the next stage starts. Nothing is thrown to the caller; success and failure both come
        /// back in the returned object.
        /// </summary>
        public returnResultOfPersonalImage linkageGetPersonImage()
        {
            // stepInfo is reassigned as stages begin so the catch block can log roughly where the
            // failure happened.
            string stepInfo = "Get personal image from DOPA (Linkage Center)";
            Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + stepInfo);

            // Created before the try so both the success path and the catch can fill it. The
            // returned code is therefore "0" or "1".
            returnResultOfPersonalImage returnResult = new returnResultOfPersonalImage();

            // Locals start as empty strings so the catch block can read them, whichever step
            // threw.
            string officerPID = "", officerCID="";
            string officerRandom = "", officerRandomLength="", officerRandomBin="", officerRandomBinLength="";
            string returnAuthenticationString="", returnAuthenticationStringLength="";
            string returnAuthenBUF64 = "", returnAuthenBUFLength = "";
            string authenRetB = "";

            string s = "";

            string returnCode = "", returnMessage = "";

            string pinString = "";
            string dopVersion = "";
            string userPinBUF64 = "";
            string userPinBUFLength = "";

            //------== Call CMSO DOP Service ==------
            try
            {
                // If the setting is missing, Get returns null and ToString throws, which is
                // reported as code "1". Each service path appended below starts with '/', so the
                // setting is expected without a trailing slash.
                string cMSOServiceURL = System.Configuration.ConfigurationSettings.AppSettings.Get("ictcmsorequest").ToString();

                // Branch choice: an empty token means a full authentication against the service;
                // otherwise the client-supplied token is reused.
                if (TKEY.Trim() == "")
                {
                    //------== Get random string ==------
                    stepInfo = "Get Random from DOPA";
                    s = cMSOServiceURL + "/ICTCMSODOPInterChange.RequestRandom.svc/ICTCMSORequestRandomService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        stepInfo + " : Request to get Random String");
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Target PID : " + _targetPID);
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "LMS Office ID : " + _OFFICEID);
                    DOPOnLineInterfaceClassLibrary.OfficerInfoForOnLineValidationWithDOPA officerInfor 
                        = new OfficerInfoForOnLineValidationWithDOPA();
                    DOPOnLineInterfaceClassLibrary.OfficerInfoForOnLineValidationWithDOPA getOfficerInfor;
                        
                    // The officer pid and cid obtained here are sent in all three requests of this
                    // branch and returned in the result.
                    getOfficerInfor = officerInfor.getOfficerInfor();
                    officerPID = getOfficerInfor.pid;
                    officerCID = getOfficerInfor.cid;

                    // Both IDs must be non-blank. A null from getOfficerInfor throws on Trim
                    // instead, and the catch reports it the same way.
                    if (officerPID.Trim() == "" || officerCID.Trim() == "")
                    {
                        throw (new Exception("Cannot get PID from officer's card."));
                    }

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Get Random String : Office PID = " + officerPID);
                    // The values form URL path segments in a fixed order: user, password, officer
                    // PID, officer CID, office ID. Only the user and password are escaped, so an
                    // ID containing '/' would shift every later segment.
                    s = s + Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/" + officerPID + "/" + officerCID + "/" + _OFFICEID;

                    // ServerCertificateValidationCallback is a process-wide static setting. This
                    // delegate accepts a certificate only when SslPolicyErrors is None. It is
                    // reassigned before each request and applies to every other HttpWebRequest in
                    // the process.
                    System.Net.ServicePointManager.ServerCertificateValidationCallback =
                    delegate(System.Object param0, System.Security.Cryptography.X509Certificates.X509Certificate param1, System.Security.Cryptography.X509Certificates.X509Chain param2, System.Net.Security.SslPolicyErrors param3) { return param3 == System.Net.Security.SslPolicyErrors.None; };

                    // WebRequest.Create defaults to GET, so all inputs travel in the path built
                    // above.
                    HttpWebRequest request = WebRequest.Create(s) as HttpWebRequest;

                    // GetResponse throws WebException for error statuses such as 404 or 500, so
                    // the check below only sees other codes, for example 204. Both routes end in
                    // the catch.
                    using (HttpWebResponse response = request.GetResponse() as HttpWebResponse)
                    {
                        if (response.StatusCode != HttpStatusCode.OK)
                            throw new Exception(String.Format(
                            "Server error (HTTPS {0}: {1}).",
                            response.StatusCode,
                            response.StatusDescription));

                        // The body is read as JSON into returnResultOfRandomProcess. A field
                        // absent from the body stays null, and its Trim below throws.
                        DataContractJsonSerializer jsonSerializer = new DataContractJsonSerializer(typeof(returnResultOfRandomProcess));
                        object objResponse = jsonSerializer.ReadObject(response.GetResponseStream());
                        returnResultOfRandomProcess jsonResponse
                        = objResponse as returnResultOfRandomProcess;

                        returnCode = jsonResponse.code.Trim();
                        returnMessage = jsonResponse.message.Trim();
                        officerRandom = jsonResponse.Random.Trim();
                        officerRandomLength = jsonResponse.RandomLength.Trim();
                        // RandomBin is the value carried forward: it is handed to VerifyOfficerPin
                        // and becomes a path segment of the authentication request.
                        officerRandomBin = jsonResponse.RandomBin.Trim();
                        officerRandomBinLength = jsonResponse.RandomBinLength.Trim();
                    }

                    // The service reports its own status in code, separate from HTTP. Anything but
                    // "0" aborts with "code; message", for example "5; denied".
                    if (returnCode != "0")
                    {
                        throw (new Exception(returnCode + "; " + returnMessage));
                    }

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Get Random String : Done");

                    //------== Verify Officer PIN ==------
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Verify PIN");
                    int rt = -1;
                    string Message = "";
                    pinString = "";
                    dopVersion = "";
                    userPinBUF64 = "";

                    CardInterOperate tk = new CardInterOperate();
                    // VerifyOfficerPin fills Message, pinString and userPinBUF64 through ref
                    // parameters. A return of 0 is treated as success, and any other value aborts
                    // with Message in the error text.
                    rt = tk.VerifyOfficerPin(officerRandomBin, ref Message, ref pinString, ref userPinBUF64);

                    if (rt == 0)
                    {
                        // The length sent is the character count of the Base64 string, not a byte
                        // count; a 344-character buffer gives "344".
                        userPinBUFLength = userPinBUF64.Length.ToString();
                    }
                    else
                    {
                        throw (new Exception("Verify PIN Error, message = " + Message));
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Verify PIN : Done");

                    //------== Get Authentication from DOPA ==------
                    stepInfo = "Get Authorize from DOPA";
                    s = cMSOServiceURL + "/ICTCMSODOPInterChange.RequestAuthen.svc/ICTCMSORequestAuthenticationService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + stepInfo);
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Request to get Authentication");

                    // Segment order for authentication: user, password, officer PID, officer CID,
                    // RandomBin, PIN buffer, buffer length. The service reads these by position.
                    s = s + Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/" 
                        + officerPID + "/" + officerCID + "/"
                        + officerRandomBin + "/"
                        + userPinBUF64 + "/" + userPinBUFLength;

                    System.Net.ServicePointManager.ServerCertificateValidationCallback =
                    delegate(System.Object param0, System.Security.Cryptography.X509Certificates.X509Certificate param1, System.Security.Cryptography.X509Certificates.X509Chain param2, System.Net.Security.SslPolicyErrors param3) { return param3 == System.Net.Security.SslPolicyErrors.None; };

                    HttpWebRequest authenRequest = WebRequest.Create(s) as HttpWebRequest;
                    using (HttpWebResponse authenRequestResponse 
                        = authenRequest.GetResponse() as HttpWebResponse)
                    {
                        if (authenRequestResponse.StatusCode != HttpStatusCode.OK)
                            throw new Exception(String.Format(
                            "Server error (HTTPS {0}: {1}).",
                            authenRequestResponse.StatusCode,
                            authenRequestResponse.StatusDescription));

                        // Parsed into returnResultOfMSASReqIntAuthen. AuthenticationString is the
                        // value carried on: it becomes the token segment of the image request and
                        // the TKEY of the result.
                        DataContractJsonSerializer jsonSerializer = new DataContractJsonSerializer(typeof(returnResultOfMSASReqIntAuthen));
                        object objResponse = jsonSerializer.ReadObject(authenRequestResponse.GetResponseStream());
                        returnResultOfMSASReqIntAuthen jsonResponse
                        = objResponse as returnResultOfMSASReqIntAuthen;

                        returnCode = jsonResponse.code.Trim();
                        returnMessage = jsonResponse.message.Trim();
                        returnAuthenticationString = jsonResponse.AuthenticationString.Trim();
                        returnAuthenticationStringLength = jsonResponse.AuthenticationStringLength.Trim();
                        returnAuthenBUF64 = jsonResponse.AuthenRBUF.Trim();
                        returnAuthenBUFLength = jsonResponse.AuthenRBUFLength.Trim();
                        authenRetB = jsonResponse.AuthenRetB.Trim();
                    }
                    
                    // The authentication status is checked only after the response is disposed. A
                    // non-zero code aborts before any image request.
                    if (returnCode != "0")
                    {
                        throw (new Exception(returnCode + "; " + returnMessage));
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Get Authorize from DOPA : Done");

                }
                else
                {
                    // Shortcut path: no random, PIN or authentication requests are made. Null
                    // OFFICEPID or OFFICECID is not caught here; it throws at the Trim calls when
                    // the image URL is built.
                    officerPID = OFFICEPID;
                    officerCID = OFFICECID;
                    returnAuthenticationString = TKEY.Trim();
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Use Authorize from client");
                }

                //------== Find target person image from DOPA ==------
                stepInfo = "Get personal image (Description) by PID";
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + stepInfo);

                //------== Call get personal image service ==------
                if (!String.IsNullOrWhiteSpace(_targetIDRequestDocumentNumber))
                {
                    s = cMSOServiceURL
                        + "/ICTCMSODOPInterChange.RequestPersonalImage.svc/ICTCMSORequestPersonalImageService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Request to get Person image");
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "ID Request Document Number to get Person image : " + _targetIDRequestDocumentNumber.Trim());

                    string serviceURL = s;
                    // Segments: user, password, officer PID, officer CID, token, document number.
                    // Everything after the user name is trimmed, and the password is escaped, so
                    // "a b" is sent as "a%20b".
                    s = s + Uri.EscapeDataString(_userName) + "/"
                        + Uri.EscapeDataString(_password.Trim()) + "/" 
                        + officerPID.Trim() + "/" + officerCID.Trim() + "/"
                        + returnAuthenticationString.Trim() + "/"
                        + _targetIDRequestDocumentNumber.Trim();

                    // Logs serviceURL, the base path captured before the segments were appended,
                    // so this line carries no user name, password or token.
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Request URL : " + serviceURL);

                }
                else
                {
                    throw (new Exception("No targer ID request document number !!!"));
                }

                System.Net.ServicePointManager.ServerCertificateValidationCallback =
                    delegate(System.Object param0, System.Security.Cryptography.X509Certificates.X509Certificate param1, System.Security.Cryptography.X509Certificates.X509Chain param2, System.Net.Security.SslPolicyErrors param3) { return param3 == System.Net.Security.SslPolicyErrors.None; };


                HttpWebRequest request1 = WebRequest.Create(s) as HttpWebRequest;

                // The prefix is joined to the previous stepInfo, so a failure here logs both stage
                // names.
                stepInfo = "Get personal image -> get response" + stepInfo;
                using (HttpWebResponse response = request1.GetResponse() as HttpWebResponse)
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                        throw new Exception(String.Format(
                        "Server error (HTTPS {0}: {1}).",
                        response.StatusCode,
                        response.StatusDescription));

                    // The image response reuses returnResultOfPersonalImage, the same type this
                    // method returns, but only selected fields are copied across, each trimmed.
                    DataContractJsonSerializer jsonSerializer = new DataContractJsonSerializer(typeof(returnResultOfPersonalImage));
                    object objResponse = jsonSerializer.ReadObject(response.GetResponseStream());
                    returnResultOfPersonalImage jsonResponse
                    = objResponse as returnResultOfPersonalImage;

                    stepInfo = "Get personal image -> get return code and message";
                    returnCode = jsonResponse.code.Trim();
                    returnMessage = jsonResponse.message.Trim();
                    if (returnCode != "0")
                    {
                        throw (new Exception(returnCode + "; " + returnMessage));
                    }
                    stepInfo = "Get personal image -> Set data";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        stepInfo);
                    // Set only after the service code is "0"; message is cleared to "" rather than
                    // copied from the response.
                    returnResult.code = "0";
                    returnResult.message = "";
                    returnResult.PID = jsonResponse.PID.Trim();

                    // Writes the returned PID into _targetPID through the setter, so the instance
                    // keeps the PID the service resolved.
                    targetPID = jsonResponse.PID.Trim();
                    returnResult.MineType = jsonResponse.MineType.Trim();
                    returnResult.Image = jsonResponse.Image.Trim();



                    // TKEY and the officer IDs are returned so that a caller who copies them onto
                    // TKEY, OFFICEPID and OFFICECID makes the next call take the shortcut branch.
                    returnResult.TKEY = returnAuthenticationString.Trim();
                    returnResult.OfficerPID = officerPID.Trim();
                    returnResult.OfficerCID = officerCID.Trim();

                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                    "Process Failure !!!");
                Console.WriteLine("Step Info : " + stepInfo);
                Console.WriteLine(ex.Message);

                // Network errors, non-OK statuses, non-zero service codes and null fields all end
                // here as code "1" with the exception text. PID, MineType and Image stay unset.
                returnResult.code = "1";
                returnResult.message = ex.Message;

                // The token is returned even on failure. If the image request fails after
                // authentication succeeded, it still carries the authentication string; it is ""
                // if authentication was never reached.
                returnResult.TKEY = returnAuthenticationString.Trim();
                // ?. is needed because officerPID can be null here, for example when OFFICEPID was
                // never set or getOfficerInfor returned a null pid.
                returnResult.OfficerPID = officerPID?.Trim();
                returnResult.OfficerCID = officerCID?.Trim();

            }
            finally
            {
                // Runs after both success and failure, so every call ends with a "Process done."
                // line.
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                    "Process done.");
            }

            // Always returns a populated object instead of throwing; callers must check code for
            // "0".
            return returnResult;
        }

        #endregion ------------- Methods -------------

    }
    /// <summary>
    /// Same chain as clsPersonImageLinkageCenter, but the image is looked up by the target PID
    /// through the ByPID service path instead of by document number.
    /// </summary>
    public class clsPersonImageByPIDLinkageCenter
    {
        #region ------------- Field -------------

        private int _userID = 0;
        private string _userName;
        private string _password;

        /// <summary>
        /// The lookup key in this class. It is checked with Trim().Length only after
        /// authentication; null throws there and returns code "1" with the runtime's message, not
        /// "No targer PID !!!".
        /// </summary>
        private string _targetPID;

        private string _TKEY;       // use authentication key from client
        private string _OFFICEPID;  // use office pid from client
        private string _OFFICECID;  // use office cid from client

        private string _OFFICEID;   // use office code that call ICT CMSO service

        #endregion ------------- Field -------------

        #region ------------- Properties --------------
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

        /// <summary>
        /// Write-only. linkageGetPersonImage overwrites it with the PID the service returns, so the
        /// next call on the same instance looks up that PID.
        /// </summary>
        public string targetPID
        {
            set { _targetPID = value; }
        }

        public string TKEY
        {
            get { return _TKEY; }
            set { _TKEY = value; }
        }

        public string OFFICEPID
        {
            get { return _OFFICEPID; }
            set { _OFFICEPID = value; }
        }

        public string OFFICECID
        {
            get { return _OFFICECID; }
            set { _OFFICECID = value; }
        }

        public string OFFICEID
        {
            get { return _OFFICEID; }
            set { _OFFICEID = value; }
        } 
        
        #endregion ------------- Properties --------------

        #region ------------- Methods -------------
        /// <summary>
        /// Same stages and failure handling as the document-number variant: random, PIN check and
        /// authentication unless TKEY is non-blank, then the image request. Only the last URL's
        /// service path and key segment differ.
        /// </summary>
        public returnResultOfPersonalImage linkageGetPersonImage()
        {
            string stepInfo = "Get personal image from DOPA (Linkage Center) using PID";
            Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + stepInfo);

            returnResultOfPersonalImage returnResult = new returnResultOfPersonalImage();

            string officerPID = "", officerCID = "";
            string officerRandom = "", officerRandomLength = "", officerRandomBin = "", officerRandomBinLength = "";
            string returnAuthenticationString = "", returnAuthenticationStringLength = "";
            string returnAuthenBUF64 = "", returnAuthenBUFLength = "";
            string authenRetB = "";

            string s = "";

            string returnCode = "", returnMessage = "";

            string pinString = "";
            string dopVersion = "";
            string userPinBUF64 = "";
            string userPinBUFLength = "";

            //------== Call CMSO DOP Service ==------
            try
            {
                string cMSOServiceURL = System.Configuration.ConfigurationSettings.AppSettings.Get("ictcmsorequest").ToString();

                // As before, a blank TKEY selects the full authentication path; a null TKEY throws
                // here and is reported as code "1".
                if (TKEY.Trim() == "")
                {
                    //------== Get random string ==------
                    stepInfo = "Get Random from DOPA";
                    s = cMSOServiceURL + "/ICTCMSODOPInterChange.RequestRandom.svc/ICTCMSORequestRandomService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        stepInfo + " : Request to get Random String");
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Target PID : " + _targetPID);
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "LMS Office ID : " + _OFFICEID);
                    DOPOnLineInterfaceClassLibrary.OfficerInfoForOnLineValidationWithDOPA officerInfor
                        = new OfficerInfoForOnLineValidationWithDOPA();
                    DOPOnLineInterfaceClassLibrary.OfficerInfoForOnLineValidationWithDOPA getOfficerInfor;

                    getOfficerInfor = officerInfor.getOfficerInfor();
                    officerPID = getOfficerInfor.pid;
                    officerCID = getOfficerInfor.cid;

                    // Blank officer IDs abort before any network call in this branch.
                    if (officerPID.Trim() == "" || officerCID.Trim() == "")
                    {
                        throw (new Exception("Cannot get PID from officer's card."));
                    }

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Get Random String : Office PID = " + officerPID);
                    // The segments are user, password, officer PID, officer CID and office ID, in
                    // that order; only the user and password are escaped.
                    s = s + Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/" + officerPID + "/" + officerCID + "/" + _OFFICEID;

                    // Assigns the same process-wide certificate callback as the other class;
                    // whichever instance ran last has set it.
                    System.Net.ServicePointManager.ServerCertificateValidationCallback =
                    delegate(System.Object param0, System.Security.Cryptography.X509Certificates.X509Certificate param1, System.Security.Cryptography.X509Certificates.X509Chain param2, System.Net.Security.SslPolicyErrors param3) { return param3 == System.Net.Security.SslPolicyErrors.None; };

                    HttpWebRequest request = WebRequest.Create(s) as HttpWebRequest;

                    using (HttpWebResponse response = request.GetResponse() as HttpWebResponse)
                    {
                        if (response.StatusCode != HttpStatusCode.OK)
                            throw new Exception(String.Format(
                            "Server error (HTTPS {0}: {1}).",
                            response.StatusCode,
                            response.StatusDescription));

                        DataContractJsonSerializer jsonSerializer = new DataContractJsonSerializer(typeof(returnResultOfRandomProcess));
                        object objResponse = jsonSerializer.ReadObject(response.GetResponseStream());
                        returnResultOfRandomProcess jsonResponse
                        = objResponse as returnResultOfRandomProcess;

                        returnCode = jsonResponse.code.Trim();
                        returnMessage = jsonResponse.message.Trim();
                        officerRandom = jsonResponse.Random.Trim();
                        officerRandomLength = jsonResponse.RandomLength.Trim();
                        // RandomBin feeds VerifyOfficerPin below and the authentication URL after
                        // it.
                        officerRandomBin = jsonResponse.RandomBin.Trim();
                        officerRandomBinLength = jsonResponse.RandomBinLength.Trim();
                    }

                    if (returnCode != "0")
                    {
                        throw (new Exception(returnCode + "; " + returnMessage));
                    }

                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Get Random String : Done");

                    //------== Verify Officer PIN ==------
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Verify PIN");
                    int rt = -1;
                    string Message = "";
                    pinString = "";
                    dopVersion = "";
                    userPinBUF64 = "";

                    CardInterOperate tk = new CardInterOperate();
                    // A return of 0 means the PIN check passed and userPinBUF64 holds the buffer
                    // sent for authentication.
                    rt = tk.VerifyOfficerPin(officerRandomBin, ref Message, ref pinString, ref userPinBUF64);

                    if (rt == 0)
                    {
                        // The length is the string's character count; a 344-character buffer gives
                        // "344".
                        userPinBUFLength = userPinBUF64.Length.ToString();
                    }
                    else
                    {
                        throw (new Exception("Verify PIN Error, message = " + Message));
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Verify PIN : Done");

                    //------== Get Authentication from DOPA ==------
                    stepInfo = "Get Authorize from DOPA";
                    s = cMSOServiceURL + "/ICTCMSODOPInterChange.RequestAuthen.svc/ICTCMSORequestAuthenticationService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + stepInfo);
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Request to get Authentication");

                    // Same positional order as in the other class: user, password, officer PID,
                    // officer CID, RandomBin, PIN buffer, buffer length.
                    s = s + Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/"
                        + officerPID + "/" + officerCID + "/"
                        + officerRandomBin + "/"
                        + userPinBUF64 + "/" + userPinBUFLength;

                    System.Net.ServicePointManager.ServerCertificateValidationCallback =
                    delegate(System.Object param0, System.Security.Cryptography.X509Certificates.X509Certificate param1, System.Security.Cryptography.X509Certificates.X509Chain param2, System.Net.Security.SslPolicyErrors param3) { return param3 == System.Net.Security.SslPolicyErrors.None; };

                    HttpWebRequest authenRequest = WebRequest.Create(s) as HttpWebRequest;
                    using (HttpWebResponse authenRequestResponse
                        = authenRequest.GetResponse() as HttpWebResponse)
                    {
                        if (authenRequestResponse.StatusCode != HttpStatusCode.OK)
                            throw new Exception(String.Format(
                            "Server error (HTTPS {0}: {1}).",
                            authenRequestResponse.StatusCode,
                            authenRequestResponse.StatusDescription));

                        DataContractJsonSerializer jsonSerializer = new DataContractJsonSerializer(typeof(returnResultOfMSASReqIntAuthen));
                        object objResponse = jsonSerializer.ReadObject(authenRequestResponse.GetResponseStream());
                        returnResultOfMSASReqIntAuthen jsonResponse
                        = objResponse as returnResultOfMSASReqIntAuthen;

                        returnCode = jsonResponse.code.Trim();
                        returnMessage = jsonResponse.message.Trim();
                        returnAuthenticationString = jsonResponse.AuthenticationString.Trim();
                        returnAuthenticationStringLength = jsonResponse.AuthenticationStringLength.Trim();
                        returnAuthenBUF64 = jsonResponse.AuthenRBUF.Trim();
                        returnAuthenBUFLength = jsonResponse.AuthenRBUFLength.Trim();
                        authenRetB = jsonResponse.AuthenRetB.Trim();
                    }

                    if (returnCode != "0")
                    {
                        throw (new Exception(returnCode + "; " + returnMessage));
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Get Authorize from DOPA : Done");

                }
                else
                {
                    // Shortcut path using the client's token and officer IDs; no random, PIN or
                    // authentication requests are made.
                    officerPID = OFFICEPID;
                    officerCID = OFFICECID;
                    returnAuthenticationString = TKEY.Trim();
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Use Authorize from client");
                }

                //------== Find target person image from DOPA ==------
                stepInfo = "Get personal image (Description) by PID";
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + stepInfo);


                //------== Call get personal image service ==------
                stepInfo = "Check target PID";
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + stepInfo);
                // An empty or whitespace-only PID fails with "No targer PID !!!" only after any
                // authentication has already run.
                if (_targetPID.Trim().Length > 0)
                {
                    s = cMSOServiceURL
                        + "/ICTCMSODOPInterChange.RequestPersonalImageByPID.svc/ICTCMSORequestPersonalImageByPIDService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Request to get Person image");
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "PID to get Person image : " + _targetPID.Trim());

                    string serviceURL = s;
                    // The key segment is the target PID; the segments before it match the
                    // document-number request.
                    s = s + Uri.EscapeDataString(_userName) + "/"
                        + Uri.EscapeDataString(_password.Trim()) + "/"
                        + officerPID.Trim() + "/" + officerCID.Trim() + "/"
                        + returnAuthenticationString.Trim() + "/"
                        + _targetPID.Trim();

                    // Only the base path is logged, so no credentials or token reach the console.
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        "Request URL : " + serviceURL);

                }
                else
                {
                    throw (new Exception("No targer PID !!!"));
                }
                // This stepInfo text is joined to the previous one, and the next assignment
                // prefixes it again, so a failure logs the chained stage names.
                stepInfo = "Get personal image -> Set Service Point Manager to avoid the certificate warning" + stepInfo;
                System.Net.ServicePointManager.ServerCertificateValidationCallback =
                    delegate(System.Object param0, System.Security.Cryptography.X509Certificates.X509Certificate param1, System.Security.Cryptography.X509Certificates.X509Chain param2, System.Net.Security.SslPolicyErrors param3) { return param3 == System.Net.Security.SslPolicyErrors.None; };


                HttpWebRequest request1 = WebRequest.Create(s) as HttpWebRequest;

                stepInfo = "Get personal image -> get response" + stepInfo;
                using (HttpWebResponse response = request1.GetResponse() as HttpWebResponse)
                {
                    if (response.StatusCode != HttpStatusCode.OK)
                        throw new Exception(String.Format(
                        "Server error (HTTPS {0}: {1}).",
                        response.StatusCode,
                        response.StatusDescription));

                    // The response is parsed into the same type this method returns; the fields
                    // used are copied across and trimmed.
                    DataContractJsonSerializer jsonSerializer = new DataContractJsonSerializer(typeof(returnResultOfPersonalImage));
                    object objResponse = jsonSerializer.ReadObject(response.GetResponseStream());
                    returnResultOfPersonalImage jsonResponse
                    = objResponse as returnResultOfPersonalImage;

                    stepInfo = "Get personal image -> get return code and message";
                    returnCode = jsonResponse.code.Trim();
                    returnMessage = jsonResponse.message.Trim();
                    if (returnCode != "0")
                    {
                        throw (new Exception(returnCode + "; " + returnMessage));
                    }
                    stepInfo = "Get personal image -> Set data";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                        stepInfo);
                    returnResult.code = "0";
                    returnResult.message = "";
                    returnResult.PID = jsonResponse.PID.Trim();

                    // Stores the PID the service returned back into _targetPID through the setter.
                    targetPID = jsonResponse.PID.Trim();
                    returnResult.MineType = jsonResponse.MineType.Trim();
                    returnResult.Image = jsonResponse.Image.Trim();



                    // Returned so the caller can pass them back as TKEY, OFFICEPID and OFFICECID
                    // and skip authentication on a later call.
                    returnResult.TKEY = returnAuthenticationString.Trim();
                    returnResult.OfficerPID = officerPID.Trim();
                    returnResult.OfficerCID = officerCID.Trim();

                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                    "Process Failure !!!");
                Console.WriteLine("Step Info : " + stepInfo);
                Console.WriteLine(ex.Message);

                // Every exception becomes code "1" with its message; the image fields stay unset.
                returnResult.code = "1";
                returnResult.message = ex.Message;

                returnResult.TKEY = returnAuthenticationString.Trim();
                // ?. handles a null officer ID from the client properties or from getOfficerInfor.
                returnResult.OfficerPID = officerPID?.Trim();
                returnResult.OfficerCID = officerCID?.Trim();

            }
            finally
            {
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " +
                    "Process done.");
            }

            // The caller must check code: "0" means PID, MineType and Image are filled.
            return returnResult;
        }

        #endregion ------------- Methods -------------

    }
}
