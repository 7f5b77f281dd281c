/*
 * Reads a person's data from a smart card, writes the card photo to pimage.jpg under the
 * configured imagePath, and returns it as a one-element list of personalInformation. A step
 * counter is incremented before each action so a failure message can name the step that failed. On
 * failure, the record carries ErrorCode "1", an empty image file name, and whatever fields were
 * read before the failure. Unread fields stay as empty strings.
 */
using System;
using System.Configuration;
using System.IO;
using System.Collections.Generic;
using System.Runtime.Serialization.Json;
using SolnoTix;

namespace SelbeNex
{
    public class clsPersonInformationSmartCard
    {
        /// <summary>
        /// Failures inside the try come back in the record instead of being thrown. The imagePath
        /// lookup sits outside the try, so a missing key escapes this method.
        /// </summary>
        public List<personalInformation> getPID()
        {
            Console.WriteLine("*********************************************************************************************");
            Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Read Smart Card start");
            AppSettingsReader appSett = new AppSettingsReader();
            List<personalInformation> lpersonInfo = new List<personalInformation>();
            string sPID = "";
            string sTitle = "";
            string sFName = "";
            string sLName = "";
            string eTitle = "";
            string eFName = "";
            string eLName = "";
            string eMName = "";
            string sGender = "";
            string sDOB = "";
            string sCardIssue = "";
            string sCardExpire = "";
            string sAdd1 = "";
            string sAdd2 = "";
            string sAdd3 = "";
            string sAdd4 = "";
            string sAdd5 = "";
            string sAdd6 = "";
            string sAdd7 = "";
            string sAdd8 = "";

            // Reaches 4 before the try. A failure in load_data reports step 5, opening the image
            // file reports 26, and copying the image reports 27.
            int iCurrentProcessStep = 0;
            iCurrentProcessStep += 1;
            string imgPath = appSett.GetValue("imagePath", typeof(string)).ToString().Trim();
            iCurrentProcessStep += 1;
            // The path is joined by plain concatenation, so imagePath needs its own trailing
            // separator: "C:\img\" gives "C:\img\pimage.jpg".
            string fileImgPath = imgPath + "pimage.jpg";
            iCurrentProcessStep += 1;
            personalInformation hdr = new personalInformation();
            iCurrentProcessStep += 1;
            hdr.ErrorCode = "0";
            hdr.Message = "";

            try
            {
                iCurrentProcessStep += 1;
                PeopleData oPI = new PeopleData().load_data("", "MOI_AID");
                iCurrentProcessStep += 1;
                sPID = oPI.pid;
                iCurrentProcessStep += 1;
                sTitle = oPI.title;
                iCurrentProcessStep += 1;
                sFName = oPI.fname;
                iCurrentProcessStep += 1;
                sLName = oPI.lname;
                iCurrentProcessStep += 1;
                eFName = oPI.e_fname;
                iCurrentProcessStep += 1;
                eLName = oPI.e_lname;
                iCurrentProcessStep += 1;
                eMName = oPI.e_mname;
                iCurrentProcessStep += 1;
                eTitle = oPI.e_title;
                iCurrentProcessStep += 1;
                sGender = oPI.sex;
                iCurrentProcessStep += 1;
                sDOB = oPI.dob;
                iCurrentProcessStep += 1;
                sCardIssue = oPI.date_issue;
                iCurrentProcessStep += 1;
                sCardExpire = oPI.date_expire;
                iCurrentProcessStep += 1;
                sAdd1 = oPI.addr1;
                iCurrentProcessStep += 1;
                sAdd2 = oPI.addr2;
                iCurrentProcessStep += 1;
                sAdd3 = oPI.addr3;
                iCurrentProcessStep += 1;
                sAdd4 = oPI.addr4;
                iCurrentProcessStep += 1;
                sAdd5 = oPI.addr5;
                iCurrentProcessStep += 1;
                sAdd6 = oPI.addr6;
                iCurrentProcessStep += 1;
                sAdd7 = oPI.addr7;
                iCurrentProcessStep += 1;
                sAdd8 = oPI.addr8;
                iCurrentProcessStep += 1;
                // FileMode.Create truncates an existing file, so every read replaces the previous
                // card's photo.
                using (FileStream fs = new FileStream(fileImgPath, FileMode.Create, FileAccess.Write))
                {
                    iCurrentProcessStep += 1;
                    oPI.image.CopyTo(fs);
                }
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Read Smart Card done");
            }
            catch (Exception ex) 
            {
                hdr.ErrorCode = "1";
                // Produces text such as "Error step : 27: message", with each CRLF in the
                // exception message replaced by " -> " to keep it on one line.
                hdr.Message = "Error step : " + iCurrentProcessStep.ToString() + ": " + ex.Message.Trim().Replace("\r\n"," -> ");
                // Cleared so callers do not read a photo left over from an earlier card.
                fileImgPath = "";
                Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Read Smart Card Failure");
                Console.WriteLine(hdr.Message);
            }
            // Runs after success and failure alike, copying whatever the locals hold at that
            // point.
            hdr.PID = sPID;
            hdr.THTitle = sTitle;
            hdr.THFirstName = sFName;
            hdr.THLastName = sLName;
            hdr.ENTitle = eTitle;
            hdr.ENFirstName = eFName;
            hdr.ENLastName = eLName;
            hdr.ENMiddleName = eMName;
            hdr.Gender = sGender;
            hdr.DateOfBirth = sDOB;
            hdr.CardIssueDate = sCardIssue;
            hdr.CardExpireDate = sCardExpire;
            hdr.Address1 = sAdd1;
            hdr.Address2 = sAdd2;
            hdr.Address3 = sAdd3;
            hdr.Address4 = sAdd4;
            hdr.Address5 = sAdd5;
            hdr.Address6 = sAdd6;
            hdr.Address7 = sAdd7;
            hdr.Address8 = sAdd8;
            hdr.ImageFileName = fileImgPath;
            // Stamped when the response is built, in yyyy-MM-dd HH:mm:ss, unlike the dd/MM/yyyy
            // console log format.
            hdr.ActionDateTime = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
            lpersonInfo.Add(hdr);
            Console.WriteLine(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " => Send response.");
            Console.WriteLine("---------------------------------------------------------------------------------------------");
            return lpersonInfo;
        }
    }
}
