/*
 * Exposes HTTP GET endpoints that each pass query-string parameters to a matching linkage-center
 * client object and return its result as JSON. Each lookup route builds a fresh result object and
 * a fresh client. It copies data, tkey and the officer fields onto the client, together with fixed
 * user id and login values, then calls one lookup method and serializes what it returns. An
 * exception raised while reading parameters or calling the client becomes an error code plus the
 * exception message on the result, so lookup routes answer with HTTP 200 even on failure. The
 * readcard route instead reads from a smart-card client and has no error handling of its own.
 */
using Nancy;
using System;
using System.Collections.Generic;

using SelbeNex;

namespace SelbeNex
{
    /// <summary>
    /// Routes are registered in the constructor through the Get indexer, and each handler creates
    /// its own objects per request, so handlers share no state.
    /// </summary>
    public class ELDALIXLinkageInterface : NancyModule
    {
        public ELDALIXLinkageInterface()
        {
            // The root route only logs a timestamp and returns fixed text, so a plain GET / shows
            // whether the host answers.
            Get["/"] = parameters =>
            {
                // Timestamps use local time in day/month/year order with a 24-hour clock.
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to root");
                return "Linkage Center Web service Hosting";
            };

            Get["/linkagepersoninformation"] = parameters =>
            {
                // The star line and the dashed line printed before the response bracket one
                // request's console output.
                Console.WriteLine("*********************************************************************************************");
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to linkagepersoninformation");
                // The result is created before the try so the catch block always has an object to
                // fill in. If the lookup fails, the response is this otherwise empty result
                // carrying only code and message.
                returnResultOfPersonalInformation result = new returnResultOfPersonalInformation();
                clsPersonInformationLinkageCenter api = new clsPersonInformationLinkageCenter();

                try
                {
                    try
                    {
                        // Query values are converted to strings here. A parameter that converts to
                        // null is passed on as-is, except tkey.
                        string data = Request.Query["data"];
                        string tkey = Request.Query["tkey"];
                        string officerpid = Request.Query["officerpid"];
                        string officercid = Request.Query["officercid"];
                        string officeid = Request.Query["officeid"];

                        // The data parameter becomes targetPID, and the three officer values are
                        // copied across unchanged. All properties are set before the lookup call
                        // that follows.
                        api.targetPID = data;
                        // UserID and the user name and password are fixed values, identical on
                        // every lookup route here, and are not taken from the request.
                        api.UserID = 1;
                        api.OFFICEPID = officerpid;
                        api.OFFICECID = officercid;
                        api.OFFICEID = officeid;
                        api.UserName = "<LINKAGE_USERNAME>";
                        api.Password = "<LINKAGE_PASSWORD>";
                        // Only tkey is trimmed. If it is missing and converts to null, Trim
                        // throws, and the outer catch reports it as P001 with that exception's
                        // message.
                        api.TKEY = tkey.Trim();

                        // On success the client's own result replaces the pre-built one, so
                        // whatever code and message it carries are returned unchanged.
                        result = api.linkageGetPersonInformation();
                    }
                    catch (Exception ex) { throw ex; }
                }
                catch (Exception ex)
                {
                    // P001 marks a failure on this route, and the exception message is trimmed of
                    // surrounding whitespace before it is sent.
                    result.code = "P001";
                    result.message = ex.Message.Trim();
                }
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Send response.");
                Console.WriteLine("---------------------------------------------------------------------------------------------");
                // The status is OK in both outcomes, so callers must inspect the code field to
                // tell success from failure.
                return Response.AsJson(result, HttpStatusCode.OK);
            };


            // Same flow as the person lookup, but it searches by first name, last name and record
            // number, with its own client class and error code P002.
            Get["/linkagepersoninformationbyname"] = parameters =>
            {
                Console.WriteLine("*********************************************************************************************");
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to linkagepersoninformationbyname");
                returnResultOfPersonalInformation result = new returnResultOfPersonalInformation();
                clsPersonInformationByNameLinkageCenter api = new clsPersonInformationByNameLinkageCenter();

                try
                {
                    try
                    {
                        string firstname = Request.Query["firstname"];
                        string lastname = Request.Query["lastname"];
                        string recordnumber = Request.Query["recordnumber"];
                        string tkey = Request.Query["tkey"];
                        string officerpid = Request.Query["officerpid"];
                        string officercid = Request.Query["officercid"];
                        string officeid = Request.Query["officeid"];

                        // targetPID is set to an empty string rather than left unset, so the
                        // by-name client starts with no person id.
                        api.targetPID = "";
                        api.targetFirstName = firstname;
                        api.targetLastName = lastname;
                        api.RecordNumber = recordnumber;
                        api.UserID = 1;
                        api.OFFICEPID = officerpid;
                        api.OFFICECID = officercid;
                        api.OFFICEID = officeid;
                        api.UserName = "<LINKAGE_USERNAME>";
                        api.Password = "<LINKAGE_PASSWORD>";
                        api.TKEY = tkey.Trim();

                        result = api.linkageGetPersonInformation();
                    }
                    catch (Exception ex) { throw ex; }
                }
                catch (Exception ex)
                {
                    // P002 separates this route's failures from the P001 failures of the lookup by
                    // person id.
                    result.code = "P002";
                    result.message = ex.Message.Trim();
                }
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Send response.");
                Console.WriteLine("---------------------------------------------------------------------------------------------");
                return Response.AsJson(result, HttpStatusCode.OK);
            };

            // House lookup for the id in the data parameter, returning a house result object.
            // Failures are tagged H001.
            Get["/linkagehouseinformation"] = parameters =>
            {
                Console.WriteLine("*********************************************************************************************");
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to linkagehouseinformation");
                returnResultOfHouseInformation result = new returnResultOfHouseInformation();
                clsHouseInformationLinkageCenter api = new clsHouseInformationLinkageCenter();

                try
                {
                    try
                    {
                        string data = Request.Query["data"];
                        string tkey = Request.Query["tkey"];
                        string officerpid = Request.Query["officerpid"];
                        string officercid = Request.Query["officercid"];
                        string officeid = Request.Query["officeid"];

                        api.targetPID = data;
                        api.UserID = 1;
                        api.OFFICEPID = officerpid;
                        api.OFFICECID = officercid;
                        api.OFFICEID = officeid;
                        api.UserName = "<LINKAGE_USERNAME>";
                        api.Password = "<LINKAGE_PASSWORD>";
                        api.TKEY = tkey.Trim();

                        result = api.linkageGetHouseInformation();
                    }
                    catch (Exception ex) { throw ex; }
                }
                catch (Exception ex)
                {
                    result.code = "H001";
                    result.message = ex.Message.Trim();
                }
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Send response.");
                Console.WriteLine("---------------------------------------------------------------------------------------------");
                return Response.AsJson(result, HttpStatusCode.OK);
            };


            // Person-in-house lookup with the same parameter handling as the house route. Its
            // failures also carry H001, so the code alone does not show which of the two routes
            // failed.
            Get["/linkagepersoninhouse"] = parameters =>
            {
                Console.WriteLine("*********************************************************************************************");
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to linkagepersoninhouse");
                returnResultOfPersonalInHouse result = new returnResultOfPersonalInHouse();
                clsPersonInHouseLinkageCenter api = new clsPersonInHouseLinkageCenter();

                try
                {
                    try
                    {
                        string data = Request.Query["data"];
                        string tkey = Request.Query["tkey"];
                        string officerpid = Request.Query["officerpid"];
                        string officercid = Request.Query["officercid"];
                        string officeid = Request.Query["officeid"];

                        api.targetPID = data;
                        api.UserID = 1;
                        api.OFFICEPID = officerpid;
                        api.OFFICECID = officercid;
                        api.OFFICEID = officeid;
                        api.UserName = "<LINKAGE_USERNAME>";
                        api.Password = "<LINKAGE_PASSWORD>";
                        api.TKEY = tkey.Trim();

                        result = api.linkageGetPersonInHouse();
                    }
                    catch (Exception ex) { throw ex; }
                }
                catch (Exception ex)
                {
                    result.code = "H001";
                    result.message = ex.Message.Trim();
                }
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Send response.");
                Console.WriteLine("---------------------------------------------------------------------------------------------");
                return Response.AsJson(result, HttpStatusCode.OK);
            };

            // Document-request lookup for the id in data, returning an ID-card request document
            // result. Failures are again reported as H001.
            Get["/linkagedocumentrequestforpid"] = parameters =>
            {
                Console.WriteLine("*********************************************************************************************");
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to linkagedocumentrequestforpid");
                returnResultOfIDCardRequestDocumentInformation result = new returnResultOfIDCardRequestDocumentInformation();
                clsDocumentRequestPIDLinkageCenter api = new clsDocumentRequestPIDLinkageCenter();

                try
                {
                    try
                    {
                        string data = Request.Query["data"];
                        string tkey = Request.Query["tkey"];
                        string officerpid = Request.Query["officerpid"];
                        string officercid = Request.Query["officercid"];
                        string officeid = Request.Query["officeid"];

                        api.targetPID = data;
                        api.UserID = 1;
                        api.OFFICEPID = officerpid;
                        api.OFFICECID = officercid;
                        api.OFFICEID = officeid;
                        api.UserName = "<LINKAGE_USERNAME>";
                        api.Password = "<LINKAGE_PASSWORD>";
                        api.TKEY = tkey.Trim();

                        result = api.linkageGetDocumentRequestPID();
                    }
                    catch (Exception ex) { throw ex; }
                }
                catch (Exception ex)
                {
                    result.code = "H001";
                    result.message = ex.Message.Trim();
                }
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Send response.");
                Console.WriteLine("---------------------------------------------------------------------------------------------");
                return Response.AsJson(result, HttpStatusCode.OK);
            };

            // Image lookup that takes both the person id and a request document number. Failures
            // are tagged I001.
            Get["/linkagepersonimage"] = parameters =>
            {
                Console.WriteLine("*********************************************************************************************");
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to linkagepersonimage");
                returnResultOfPersonalImage result = new returnResultOfPersonalImage();
                clsPersonImageLinkageCenter api = new clsPersonImageLinkageCenter();

                try
                {
                    try
                    {
                        string data = Request.Query["data"];
                        string tkey = Request.Query["tkey"];
                        string officerpid = Request.Query["officerpid"];
                        string officercid = Request.Query["officercid"];
                        string officeid = Request.Query["officeid"];
                        // The extra parameter is read with exactly this casing,
                        // IDRequestDocumentNumber, and is passed to the client as
                        // targetIDRequestDocumentNumber alongside the person id.
                        string IDRequestDocumentNumber = Request.Query["IDRequestDocumentNumber"];

                        api.targetPID = data;
                        api.UserID = 1;
                        api.OFFICEPID = officerpid;
                        api.OFFICECID = officercid;
                        api.OFFICEID = officeid;
                        api.targetIDRequestDocumentNumber = IDRequestDocumentNumber;
                        api.UserName = "<LINKAGE_USERNAME>";
                        api.Password = "<LINKAGE_PASSWORD>";
                        api.TKEY = tkey.Trim();

                        result = api.linkageGetPersonImage();
                    }
                    catch (Exception ex) { throw ex; }
                }
                catch (Exception ex)
                {
                    result.code = "I001";
                    result.message = ex.Message.Trim();
                }
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Send response.");
                Console.WriteLine("---------------------------------------------------------------------------------------------");
                return Response.AsJson(result, HttpStatusCode.OK);
            };


            // Image lookup with its own by-PID client class. Failures are tagged I002.
            Get["/linkagepersonimagebypid"] = parameters =>
            {
                Console.WriteLine("*********************************************************************************************");
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to linkagepersonimagebypid");
                returnResultOfPersonalImage result = new returnResultOfPersonalImage();
                clsPersonImageByPIDLinkageCenter api = new clsPersonImageByPIDLinkageCenter();

                try
                {
                    try
                    {
                        string data = Request.Query["data"];
                        string tkey = Request.Query["tkey"];
                        string officerpid = Request.Query["officerpid"];
                        string officercid = Request.Query["officercid"];
                        string officeid = Request.Query["officeid"];
                        // The key TargetPID is read with this exact casing, separately from data.
                        string targetpid = Request.Query["TargetPID"];

                        api.targetPID = data;
                        api.UserID = 1;
                        api.OFFICEPID = officerpid;
                        api.OFFICECID = officercid;
                        api.OFFICEID = officeid;
                        // This second assignment replaces the value taken from data, so the id the
                        // client holds is the TargetPID query value, and data has no effect on
                        // this route.
                        api.targetPID = targetpid;
                        api.UserName = "<LINKAGE_USERNAME>";
                        api.Password = "<LINKAGE_PASSWORD>";
                        api.TKEY = tkey.Trim();

                        result = api.linkageGetPersonImage();
                    }
                    catch (Exception ex) { throw ex; }
                }
                catch (Exception ex)
                {
                    result.code = "I002";
                    result.message = ex.Message.Trim();
                }
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Send response.");
                Console.WriteLine("---------------------------------------------------------------------------------------------");
                return Response.AsJson(result, HttpStatusCode.OK);
            };

            // This route reads from a local smart-card client rather than the linkage center,
            // takes no query parameters and logs only the request line.
            Get["/readcard"] = parameters =>
            {
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Request to readcard");
                clsPersonInformationSmartCard api = new clsPersonInformationSmartCard();
                // getPID returns a list of personal-information records, and the whole list is
                // serialized. With no try/catch here, an exception from the card client propagates
                // out of the handler instead of becoming an error code in the body.
                List<personalInformation> result = api.getPID();
                return Response.AsJson(result, HttpStatusCode.OK);
            };
        }
    }
}
