/*
 * Plain data carrier with one string property per field, which clsPersonInformationSmartCard fills
 * from a card read, including error status, photo path and a timestamp.
 */
using System.Runtime.Serialization.Json;
using LINKAGECENTER;
using DOPOnLineInterfaceClassLibrary;

namespace SelbeNex
{
    public class personalInformation
    {
        /// <summary>
        /// Set to "0" before the card read starts and changed to "1" only when the read fails.
        /// </summary>
        private string _ErrorCode;
        public string ErrorCode 
        {
            get { return _ErrorCode; }
            set { _ErrorCode = value; }
        }

        /// <summary>
        /// Empty on success. On failure it holds "Error step : n: " followed by the exception text.
        /// </summary>
        private string _Message;
        public string Message
        {
            get { return _Message; }
            set { _Message = value; }
        }

        /// <summary>
        /// The PID as read from the card, copied without trimming or reformatting.
        /// </summary>
        private string _PID;
        public string PID
        {
            get { return _PID; }
            set { _PID = value; }
        }
        
        private string _THTitle;
        public string THTitle
        {
            get { return _THTitle; }
            set { _THTitle = value; }
        }

        private string _THFirstName;
        public string THFirstName
        {
          get { return _THFirstName; }
          set { _THFirstName = value; }
        }

        private string _THLastName;
        public string THLastName
        {
          get { return _THLastName; }
          set { _THLastName = value; }
        }

        private string _ENTitle;
        public string ENTitle
        {
          get { return _ENTitle; }
          set { _ENTitle = value; }
        }

        private string _ENFirstName;
        public string ENFirstName
        {
          get { return _ENFirstName; }
          set { _ENFirstName = value; }
        }

        private string _ENLastName;
        public string ENLastName
        {
          get { return _ENLastName; }
          set { _ENLastName = value; }
        }

        private string _ENMiddleName;
        public string ENMiddleName
        {
          get { return _ENMiddleName; }
          set { _ENMiddleName = value; }
        }

        private string _Gender;
        public string Gender
        {
          get { return _Gender; }
          set { _Gender = value; }
        }

        /// <summary>
        /// Stored exactly as the card returns it. Unlike the linkage-center result, it is not
        /// converted to dd/MM/yyyy.
        /// </summary>
        private string _DateOfBirth;
        public string DateOfBirth
        {
          get { return _DateOfBirth; }
          set { _DateOfBirth = value; }
        }

        /// <summary>
        /// Both card dates are copied as read from the card, with no parsing or validation.
        /// </summary>
        private string _CardIssueDate;
        public string CardIssueDate
        {
          get { return _CardIssueDate; }
          set { _CardIssueDate = value; }
        }

        private string _CardExpireDate;
        public string CardExpireDate
        {
          get { return _CardExpireDate; }
          set { _CardExpireDate = value; }
        }

        /// <summary>
        /// Address1 through Address8 map one-to-one to the card's addr1 through addr8 fields in
        /// order.
        /// </summary>
        private string _Address1;
        public string Address1
        {
          get { return _Address1; }
          set { _Address1 = value; }
        }

        private string _Address2;
        public string Address2
        {
          get { return _Address2; }
          set { _Address2 = value; }
        }

        private string _Address3;
        public string Address3
        {
          get { return _Address3; }
          set { _Address3 = value; }
        }

        private string _Address4;
        public string Address4
        {
          get { return _Address4; }
          set { _Address4 = value; }
        }

        private string _Address5;
        public string Address5
        {
          get { return _Address5; }
          set { _Address5 = value; }
        }

        private string _Address6;
        public string Address6
        {
          get { return _Address6; }
          set { _Address6 = value; }
        }

        private string _Address7;
        public string Address7
        {
          get { return _Address7; }
          set { _Address7 = value; }
        }

        private string _Address8;
        public string Address8
        {
          get { return _Address8; }
          set { _Address8 = value; }
        }

        /// <summary>
        /// Full path of the photo written during the read, or empty when the read failed.
        /// </summary>
        private string _ImageFileName;
        public string ImageFileName
        {
          get { return _ImageFileName; }
          set { _ImageFileName = value; }
        }

        /// <summary>
        /// Time the response record was built, formatted yyyy-MM-dd HH:mm:ss.
        /// </summary>
        private string _ActionDateTime;
        public string ActionDateTime
        {
            get { return _ActionDateTime; }
            set { _ActionDateTime = value; }
        }
    }
}
