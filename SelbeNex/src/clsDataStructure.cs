/*
 * Declares plain result containers, each pairing a status code and message with the payload of one
 * operation: a random-value step, an authentication step, a personal record, a house record, or
 * the people listed for a house. Every member is a string, including lengths, counts, dates and
 * codes, so readers must parse numbers themselves, and an unset member is null rather than zero or
 * empty. The types hold no logic and no call order, so whoever fills one decides which members
 * apply.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using System.Net.NetworkInformation;
using System.Net.Security;
using Nancy.Json;
using Nancy;
using Nancy.Extensions;
namespace SelbeNex
{
    /// <summary>
    /// Internal class with no members; its constructor does nothing, so an instance carries no
    /// state.
    /// </summary>
    class clsDataStructure
    {
        public clsDataStructure()
        {

        }

    }
    /// <summary>
    /// Wraps a list of Person entries with the shared code and message pair.
    /// </summary>
    public class returnResult
    {
        /// <summary>
        /// A public field rather than a property, unlike every other member here, so code that
        /// reflects over properties alone will not see it; it stays null until assigned, and null
        /// is distinct from an empty list.
        /// </summary>
        public List<Person> person;
        public string code { get; set; }
        public string message { get; set; }
    }
    /// <summary>
    /// Each random value travels with its length as text: Random with RandomLength and RandomBin
    /// with RandomBinLength, alongside PID and CID.
    /// </summary>
    public class returnResultOfRandomProcess
    {
        public string code { get; set; }
        public string message { get; set; }
        public string PID { get; set; }
        public string CID { get; set; }

        public string Random { get; set; }
        public string RandomLength { get; set; }

        public string RandomBin { get; set; }
        public string RandomBinLength { get; set; }
    }

    /// <summary>
    /// AuthenticationString and AuthenRBUF each have a matching length string, while AuthenRetB has
    /// none.
    /// </summary>
    public class returnResultOfMSASReqIntAuthen
    {
        public string code { get; set; }
        public string message { get; set; }
        public string AuthenticationString { get; set; }
        public string AuthenticationStringLength { get; set; }
        public string AuthenRBUF { get; set; }
        public string AuthenRBUFLength { get; set; }
        public string AuthenRetB { get; set; }
    }
    /// <summary>
    /// Flat record for one person in which many values come as a code and text pair, such as
    /// genderCode with gender and nationalityCode with nationality.
    /// </summary>
    public class returnResultOfPersonalInformation
    {
        public string code { get; set; }
        public string message { get; set; }
        public string pid { get; set; }
        public string titleCode { get; set; }
        public string title { get; set; }
        public string titleName { get; set; }
        public string titleSex { get; set; }
        public string firstName { get; set; }
        public string middleName { get; set; }
        public string lastName { get; set; }
        public string genderCode { get; set; }
        public string gender { get; set; }
        public string dateofbirth { get; set; }
        public string nationalityCode { get; set; }
        public string nationality { get; set; }
        public string homestatusCode { get; set; }
        public string homestatus { get; set; }
        public string personstatusCode { get; set; }
        public string personstatus { get; set; }
        public string moveindate { get; set; }
        public string age { get; set; }
        public string fatherpid { get; set; }
        public string motherpid { get; set; }
        public string fathername { get; set; }
        public string mothername { get; set; }
        public string fathernationalityCode { get; set; }
        public string fathernationality { get; set; }
        public string mothernationalityCode { get; set; }
        public string mothernationality { get; set; }
        public string changenationality { get; set; }
        public string changenationalitydate { get; set; }
        public string houseid { get; set; }
        public string housenumber { get; set; }
        public string moo { get; set; }
        public string alley { get; set; }
        public string soi { get; set; }
        public string road { get; set; }
        public string subdistrict { get; set; }
        public string district { get; set; }
        public string province { get; set; }
        public string ZipCode { get; set; }
        public string reserve { get; set; }
        public string englishTitleName { get; set; }
        public string englishFirstName { get; set; }
        public string englishMiddleName { get; set; }
        public string englishLastName { get; set; }
        /// <summary>
        /// TKEY, OfficerPID and OfficerCID recur with the same names in the house and
        /// personal-in-house results.
        /// </summary>
        public string TKEY { get; set; }
        public string OfficerPID { get; set; }
        public string OfficerCID { get; set; }
        /// <summary>
        /// recordNumber and totalRecord are both text, so comparing or ordering them needs parsing
        /// first; for example "10" sorts before "9" as a string.
        /// </summary>
        public string recordNumber { get; set; }
        public string totalRecord { get; set; }
    }
    /// <summary>
    /// House record where most place and type fields have a Code companion, such as AlleyCode,
    /// SoiCode and ProvinceCode, while HouseNumber and Moo have none.
    /// </summary>
    public class returnResultOfHouseInformation
    {
        public string code { get; set; }
        public string message { get; set; }
        public string HouseID { get; set; }
        public string DepartmentName { get; set; }
        public string DepartmentNameCode { get; set; }
        public string HouseNumber { get; set; }
        public string Moo { get; set; }
        public string Alley { get; set; }
        public string AlleyCode { get; set; }
        public string Soi { get; set; }
        public string SoiCode { get; set; }
        public string Road { get; set; }
        public string RoadCode { get; set; }
        public string Subdistrict { get; set; }
        public string SubdistrictCode { get; set; }
        public string District { get; set; }
        public string DistrictCode { get; set; }
        public string Province { get; set; }
        public string ProvinceCode { get; set; }
        public string HouseType { get; set; }
        public string HouseTypeCode { get; set; }
        public string BuildingApproveDate { get; set; }
        public string ExpireDate { get; set; }
        public string HousingName { get; set; }
        public string BuildingName { get; set; }
        public string BuildingLocation { get; set; }
        public string ZipCode { get; set; }
        public string HouseManner { get; set; }
        public string HouseSize { get; set; }
        public string LivingSize { get; set; }
        public string LandHoldingDocument { get; set; }
        public string LandHoldingNumber { get; set; }
        public string LandHoldingSize { get; set; }
        public string TelephoneNumber { get; set; }
        public string DocumentNumberOfApproval { get; set; }
        public string CommunityName { get; set; }
        public string TKEY { get; set; }
        public string OfficerPID { get; set; }
        public string OfficerCID { get; set; }
    }

    /// <summary>
    /// Holds the list of people for a house plus a separate total string that this class never
    /// derives from the list.
    /// </summary>
    public class returnResultOfPersonalInHouse
    {
        /// <summary>
        /// Null until set; total is not kept in step with the list's count here, so whoever fills
        /// the object must keep the two consistent.
        /// </summary>
        public List<PersonalInHouseItem> PersonalInHouseList { get; set; }
        public string code { get; set; }
        public string message { get; set; }
        public string PID { get; set; }
        public string total { get; set; }
        public string TKEY { get; set; }
        public string OfficerPID { get; set; }
        public string OfficerCID { get; set; }
    }
}
