/*
 * Looks up a person's registration record through a web service in three HTTP stages, unless the
 * caller already holds an authentication key. With an empty TKEY, the method reads the officer's
 * PID and CID from a card and requests a random value. It then verifies the officer's PIN on the
 * card against that random value and exchanges the result for an authentication string. With a
 * non-empty TKEY, it skips all of that and reuses the caller's key and officer IDs. The final
 * stage fetches the target person's record and copies it into a returnResultOfPersonalInformation.
 * Failures are reported through its code and message fields rather than thrown.
 */
using System;
using System.IO;
using System.Net;
using System.Runtime.Serialization.Json;
using LINKAGECENTER;
using DOPOnLineInterfaceClassLibrary;

namespace SelbeNex
{
    /// <summary>
    /// Callers set the credentials, target PID and optional session values through the properties,
    /// then call linkageGetPersonInformation. The credential setters are write-only, so those
    /// values can only be read back inside this class.
    /// </summary>
    public class clsPersonInformationLinkageCenter
    {
        #region {Property}
        private int _userID = 0;
        public int UserID { set { _userID = value; } }
        
        /// <summary>
        /// The user name and password are passed through Uri.EscapeDataString and sent as the first
        /// two path segments of every service request.
        /// </summary>
        private string _userName = null;
        public string UserName { set { _userName = value; } }
        
        private string _password = null;
        public string Password { set { _password = value; } }

        /// <summary>
        /// Must hold a non-blank value when the lookup stage runs, or the method fails with code
        /// "1". A successful lookup overwrites it with the PID returned by the service.
        /// </summary>
        private string _targetPID = null;
        public string targetPID { set { _targetPID = value; } }

        /// <summary>
        /// Chooses the path through linkageGetPersonInformation. Blank or whitespace runs the full
        /// card, PIN and authentication handshake. Any other value is trimmed and used directly as
        /// the authentication string. A null value makes Trim throw, which the method's catch turns
        /// into code "1".
        /// </summary>
        private string _TKEY = null;
        public string TKEY { get { return _TKEY; } set { _TKEY = value; } }
       
        /// <summary>
        /// OFFICEPID and OFFICECID are read only when TKEY is non-blank, where they replace the PID
        /// and CID otherwise read from the officer's card.
        /// </summary>
        private string _OFFICEPID = null;
        public string OFFICEPID { get { return _OFFICEPID; } set { _OFFICEPID = value; } }
       
        private string _OFFICECID = null;
        public string OFFICECID { get { return _OFFICECID; } set { _OFFICECID = value; } }

        /// <summary>
        /// Sent only as the last path segment of the random-value request.
        /// </summary>
        private string _OFFICEID = null;
        public string OFFICEID { get { return _OFFICEID; } set { _OFFICEID = value; } }
        #endregion {Property}

        /// <summary>
        /// Returns a new result object on every call. Code "0" means success with all person fields
        /// filled, while code "1" carries the exception message. Any exception raised inside the
        /// try is converted this way rather than propagated.
        /// </summary>
        public returnResultOfPersonalInformation linkageGetPersonInformation()
        {
            string actInfo = "Get personal information from DOPA (Linkage Center)";
            Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + actInfo);
            returnResultOfPersonalInformation rt = new returnResultOfPersonalInformation();
            // These locals carry values between stages. The random stage supplies RandomBin to the
            // PIN check and the authentication request. The PIN check supplies the PIN value and
            // its length, and the authentication stage supplies the key used for the lookup.
            string apiRequestPID = "";
            string apiRequestCID = "";
            string apiRequestRandom = "";
            string apiRequestRandomLength = "";
            string apiRequestRandomBin = "";
            string apiRequestRandomBinLength = "";

            string apiRequestAuthenticationString = "";
            string apiRequestAuthenticationStringLength = "";
            string apiRequestAuthenRBUF = "";
            string apiRequestAuthenRBUFLength = "";
            string apiRequestAuthenRetB = "";

            string apiRequestPIN = "";
            string apiRequestPIN_ENC = "";
            string apiRequestPIN_ENCLength = "";

            string apiRequestHeader = "";
            string apiRequestPath = "";

            string strApiReturnCode = "";
            string strApiReturnMsg = "";

            apiRequestPIN = "";
            try
            {
                
                // Base URL that every stage prefixes to its service path. A missing key leaves Get
                // returning null, and the ToString call then throws, ending in code "1".
                apiRequestHeader = System.Configuration.ConfigurationSettings.AppSettings.Get("ixrovikrequest").ToString();
                if (TKEY.Trim() == "")
                {
                    #region {Get Random}
                    actInfo = "Get Random from DOPA";
                    apiRequestPath = apiRequestHeader + "/IXROVIKDOPInterChange.RequestRandom.svc/IXROVIKRequestRandomService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + actInfo + " : Request to get Random String");
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Target PID : " + _targetPID);
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => LMS Office ID : " + _OFFICEID);
                    OfficerInfoForOnLineValidationWithDOPA oPR = new DOPOnLineInterfaceClassLibrary.OfficerInfoForOnLineValidationWithDOPA();
                    OfficerInfoForOnLineValidationWithDOPA oREt;
                    // The officer's card supplies the PID and CID that identify the caller in both
                    // the random and authentication requests.
                    oREt = oPR.getOfficerInfor();
                    apiRequestPID = oREt.pid;
                    apiRequestCID = oREt.cid;
                    if (apiRequestPID.Trim() == "" || apiRequestCID.Trim() == "")
                    {
                        throw (new System.Exception("Cannot get PID from officer's card."));
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Get Random String : Office PID = " + apiRequestPID);
                    // Path segments in order: user name, password, officer PID, officer CID,
                    // office ID.
                    apiRequestPath += Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/" + apiRequestPID + "/" + apiRequestCID + "/" + _OFFICEID;
                    HttpWebRequest wrGETURL = WebRequest.Create(apiRequestPath) as HttpWebRequest;
                    using (HttpWebResponse respGETURL = wrGETURL.GetResponse() as HttpWebResponse)
                    {
                        // Error statuses make GetResponse throw before this check. The check
                        // therefore only rejects responses that arrive without error but with a
                        // status other than 200.
                        if (respGETURL.StatusCode != HttpStatusCode.OK)
                            throw new Exception(String.Format("Server error (HTTPS {0}: {1}).", respGETURL.StatusCode, respGETURL.StatusDescription));
                        var js = new DataContractJsonSerializer(typeof(returnResultOfRandomProcess));
                        Object pResp = js.ReadObject(respGETURL.GetResponseStream());
                        // The `as` cast yields null if the payload is not this type, and the next
                        // line then throws, ending in code "1".
                        var oGetRandReturn = pResp as returnResultOfRandomProcess;
                        strApiReturnCode = oGetRandReturn.code.Trim();
                        strApiReturnMsg = oGetRandReturn.message.Trim();
                        apiRequestRandom = oGetRandReturn.Random.Trim();
                        apiRequestRandomLength = oGetRandReturn.RandomLength.Trim();
                        apiRequestRandomBin = oGetRandReturn.RandomBin.Trim();
                        apiRequestRandomBinLength = oGetRandReturn.RandomBinLength.Trim();
                    }
                    // The service signals success with code "0". Any other code becomes an
                    // exception text such as "5; message" and stops before the PIN check.
                    if (strApiReturnCode != "0")
                    {
                        throw (new System.Exception(strApiReturnCode + "; " + strApiReturnMsg)); 
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Get Random String : Done");

                    #endregion {Get Random}

                    #region {Verify PIN}
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Verify PIN");
                    int iRetCardPin = -1;
                    string sRetMessage = "";
                    apiRequestPIN = "";
                    apiRequestPIN_ENC = "";
                    apiRequestPIN_ENCLength = "";
                    CardInterOperate oCard = new LINKAGECENTER.CardInterOperate();
                    // The card checks the officer's PIN against the random value and returns 0 on
                    // success. Its message and both output values come back through the ref
                    // arguments.
                    iRetCardPin = oCard.VerifyOfficerPin(apiRequestRandomBin, ref sRetMessage, ref apiRequestPIN_ENC, ref apiRequestPIN);
                    if (iRetCardPin == 0)
                    {
                        // Taken from the value in the last ref argument, the same value placed in
                        // the authentication path. A 256-character value gives "256".
                        apiRequestPIN_ENCLength = apiRequestPIN.Length.ToString();
                    }
                    else
                    {
                        throw (new System.Exception("Verify PIN Error, message = " + sRetMessage)); 
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Verify PIN : Done");
                    #endregion {Verify PIN}

                    #region {Get Authen}
                    actInfo = "Get Authorize from DOPA";
                    apiRequestPath = apiRequestHeader + "/IXROVIKDOPInterChange.RequestAuthen.svc/IXROVIKRequestAuthenticationService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + actInfo);
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to get Authentication");
                    // Path segments in order: user name, password, officer PID, officer CID,
                    // RandomBin, PIN value, then that value's length, appended on the next line.
                    string apiRequestAuthenParam = Uri.EscapeDataString(_userName) + "/" + Uri.EscapeDataString(_password) + "/" + apiRequestPID + "/" + apiRequestCID + "/" + apiRequestRandomBin + "/" + apiRequestPIN ;
                    apiRequestAuthenParam = apiRequestAuthenParam + "/" + apiRequestPIN_ENCLength ;
                    apiRequestPath = apiRequestPath + apiRequestAuthenParam;
                    HttpWebRequest wrGETURL_REQAUTH = WebRequest.Create(apiRequestPath) as HttpWebRequest;
                    using (HttpWebResponse respGETURL_REQAUTH = wrGETURL_REQAUTH.GetResponse() as HttpWebResponse)
                    {
                        if (respGETURL_REQAUTH.StatusCode != HttpStatusCode.OK)
                            throw new Exception(String.Format("Server error (HTTPS {0}: {1}).", respGETURL_REQAUTH.StatusCode, respGETURL_REQAUTH.StatusDescription));
                        var js = new DataContractJsonSerializer(typeof(returnResultOfMSASReqIntAuthen));
                        Object pResp = js.ReadObject(respGETURL_REQAUTH.GetResponseStream());
                        var oGetAuthenReturn = pResp as returnResultOfMSASReqIntAuthen;
                        strApiReturnCode = oGetAuthenReturn.code.Trim();
                        strApiReturnMsg = oGetAuthenReturn.message.Trim();
                        // Only AuthenticationString is read after this block. It becomes the key
                        // for the lookup and is returned as rt.TKEY.
                        apiRequestAuthenticationString = oGetAuthenReturn.AuthenticationString.Trim();
                        apiRequestAuthenticationStringLength = oGetAuthenReturn.AuthenticationStringLength.Trim();
                        apiRequestAuthenRBUF = oGetAuthenReturn.AuthenRBUF.Trim();
                        apiRequestAuthenRBUFLength = oGetAuthenReturn.AuthenRBUFLength.Trim();
                        apiRequestAuthenRetB = oGetAuthenReturn.AuthenRetB.Trim();
                    }
                    if (strApiReturnCode != "0")
                    {
                        throw (new System.Exception(strApiReturnCode + "; " + strApiReturnMsg));
                    }
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Get Authorize from DOPA : Done");
                    #endregion{Get Authen}
                }
                else
                {
                    apiRequestPID = OFFICEPID;
                    apiRequestCID = OFFICECID;
                    // The caller's key replaces the whole handshake, so no card is read on this
                    // path.
                    apiRequestAuthenticationString = TKEY.Trim();
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Use Authorize from client");
                }

                #region {Get PID}
                actInfo = "Get personal information (Description) by PID";
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + actInfo);
                // Checked before the request is built, so a blank target PID never reaches the
                // service.
                if (_targetPID.Trim().Length > 0)
                {
                    apiRequestPath = apiRequestHeader + "/IXROVIKDOPInterChange.RequestPersonalInformation.svc/IXROVIKRequestPersonalInformationService/data/";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to get Person information");
                    // Path segments in order: user name, password, officer PID, officer CID,
                    // authentication string, target PID. Here the password is trimmed before
                    // escaping.
                    apiRequestPath = apiRequestPath +
                                Uri.EscapeDataString(_userName) + "/" +
                                Uri.EscapeDataString(_password.Trim()) + "/" +
                                apiRequestPID.Trim() + "/" +
                                apiRequestCID.Trim() + "/" +
                                apiRequestAuthenticationString.Trim() + "/" +
                                _targetPID.Trim();
                }
                else
                {
                    throw (new System.Exception("No targer PID !!!"));
                }

                HttpWebRequest wrGET = WebRequest.Create(apiRequestPath) as HttpWebRequest;
                actInfo = "Get personal information (Description) -> get response" + actInfo;
                using (HttpWebResponse respGET = wrGET.GetResponse() as HttpWebResponse)
                {
                    if (respGET.StatusCode != HttpStatusCode.OK)
                        throw new Exception(String.Format("Server error (HTTPS {0}: {1}).", respGET.StatusCode, respGET.StatusDescription));
                    var js = new DataContractJsonSerializer(typeof(returnResultOfPersonalInformation));
                    Object pResp = js.ReadObject(respGET.GetResponseStream());
                    var jsonResponse = pResp as returnResultOfPersonalInformation;

                    actInfo = "Get personal information (Description) -> get return code and message";
                    strApiReturnCode = jsonResponse.code.Trim();
                    strApiReturnMsg = jsonResponse.message.Trim();

                    // A non-zero service code skips every field assignment below, leaving rt with
                    // code "1" from the catch.
                    if (strApiReturnCode != "0")
                    {
                        throw (new System.Exception(strApiReturnCode + "; " + strApiReturnMsg));
                    }

                    actInfo = "Get personal information (Description) -> Set data";
                    Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => " + actInfo);
                    rt.code = "0";
                    rt.message = "";
                    
                    rt.pid = jsonResponse.pid.Trim();
                    // Updates this instance's target PID, so a later call on the same object looks
                    // up the returned PID.
                    targetPID = jsonResponse.pid.Trim();
                    rt.title = jsonResponse.title.Trim();
                    rt.firstName = jsonResponse.firstName.Trim();
                    rt.lastName = jsonResponse.lastName.Trim();
                    rt.gender = jsonResponse.gender.Trim();
                    // Converts a yyyyMMdd string to dd/MM/yyyy, so "19851231" becomes
                    // "31/12/1985". A value shorter than eight characters throws and ends in code
                    // "1".
                    String sBirthDate = jsonResponse.dateofbirth.Trim().Substring(6, 2) + "/" + jsonResponse.dateofbirth.Trim().Substring(4, 2) + "/" + jsonResponse.dateofbirth.Trim().Substring(0, 4);
                    rt.dateofbirth = sBirthDate;
                    rt.nationality = jsonResponse.nationality.Trim();
                    rt.homestatus = jsonResponse.homestatus.Trim();
                    rt.personstatus = jsonResponse.personstatus.Trim();
                    // The move-in date is reformatted the same way and has the same
                    // eight-character requirement.
                    String sMovedate = jsonResponse.moveindate.Trim().Substring(6, 2) + "/" + jsonResponse.moveindate.Trim().Substring(4, 2) + "/" + jsonResponse.moveindate.Trim().Substring(0, 4);
                    rt.moveindate = sMovedate;
                    rt.age = jsonResponse.age.Trim();
                    rt.fatherpid = jsonResponse.fatherpid.Trim();
                    rt.motherpid = jsonResponse.motherpid.Trim();
                    rt.fathername = jsonResponse.fathername.Trim();
                    rt.mothername = jsonResponse.mothername.Trim();
                    rt.fathernationality = jsonResponse.fathernationality.Trim();
                    rt.mothernationality = jsonResponse.mothernationality.Trim();
                    rt.changenationality = jsonResponse.changenationality.Trim();
                    rt.changenationalitydate = jsonResponse.changenationalitydate.Trim();
                    rt.houseid = jsonResponse.houseid.Trim();
                    rt.housenumber = jsonResponse.housenumber.Trim();
                    rt.moo = jsonResponse.moo.Trim();
                    rt.alley = jsonResponse.alley.Trim();
                    rt.soi = jsonResponse.soi.Trim();
                    rt.road = jsonResponse.road.Trim();
                    rt.subdistrict = jsonResponse.subdistrict.Trim();
                    rt.district = jsonResponse.district.Trim();
                    rt.province = jsonResponse.province.Trim();
                    rt.genderCode = jsonResponse.genderCode.Trim();
                    rt.nationalityCode = jsonResponse.nationalityCode.Trim();
                    rt.homestatusCode = jsonResponse.homestatusCode.Trim();
                    rt.personstatusCode = jsonResponse.personstatusCode.Trim();
                    rt.englishFirstName = jsonResponse.englishFirstName.Trim();
                    rt.englishLastName = jsonResponse.englishLastName.Trim();
                    rt.englishMiddleName = jsonResponse.englishMiddleName.Trim();
                    rt.englishTitleName = jsonResponse.englishTitleName.Trim();
                    rt.titleCode = jsonResponse.titleCode.Trim();
                    rt.titleName = jsonResponse.titleName.Trim();
                    rt.titleSex = jsonResponse.titleSex.Trim();
                    // Returning the key and officer IDs lets a caller feed them back through TKEY,
                    // OFFICEPID and OFFICECID, so the next call skips the card and the handshake.
                    rt.TKEY = apiRequestAuthenticationString.Trim();
                    rt.OfficerPID = apiRequestPID.Trim();
                    rt.OfficerCID = apiRequestCID.Trim();
                }
                #endregion {Get PID}
            }
            catch (Exception e)
            {
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Process Failure !!!");
                Console.WriteLine("Step Info : " + actInfo);
                Console.WriteLine(e.Message);
                rt.code = "1";
                rt.message = e.Message; 
                // Returns whatever authentication string was obtained before the failure. This is
                // empty if the failure came earlier than the authentication stage, or the caller's
                // trimmed TKEY on the reuse path.
                rt.TKEY = apiRequestAuthenticationString.Trim();
            }
            finally
            {
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Process done.");
            }

            return rt;
        }
    }
}
