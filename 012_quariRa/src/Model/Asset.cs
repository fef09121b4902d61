/*
 * Holds one licensed product returned by the service and decides whether it has lapsed. It treats
 * DateTime.MinValue as an unset date and compares the earlier of expiry and revocation with the
 * day the object was created.
 */
using System;
using System.Xml.XPath;
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace quariRa.Model
{
    public class Asset
    {
        /// <summary>
        /// Captured once at construction, so IsExpired compares against that day, not the day of
        /// the call.
        /// </summary>
        private System.DateTime ActualDate = System.DateTime.Now.Date;

        private string _SerialNumber;
        private string _ProductCode;
        private string _Description;
        private DateTime _ExpiringAssetDate;
        private DateTime _ExpiringServiceDate;
        private DateTime _RevocationDate;

        [DataMemberAttribute()]
        public string SerialNumber
        {
            get { return _SerialNumber;}
            set { _SerialNumber = value;}
        }

        [DataMemberAttribute()]
        public string ProductCode
        {
            get { return _ProductCode;}
            set { _ProductCode = value;}
        }

        [DataMemberAttribute()]
        public string Description
        {
            get { return _Description;}
            set { _Description = value;}
        }

        [DataMemberAttribute()]
        public DateTime ExpiringAssetDate
        {
            get { return _ExpiringAssetDate;}
            set { _ExpiringAssetDate = value;}
        }

        [DataMemberAttribute()]
        public DateTime ExpiringServiceDate
        {
            get { return _ExpiringServiceDate;}
            set { _ExpiringServiceDate = value;}
        }
        
        [DataMemberAttribute()]
        public DateTime RevocationDate
        {
            get { return _RevocationDate;}
            set { _RevocationDate = value;}
        }

        //verifica se la licenza dell'asset è scaduta
        internal bool IsExpired()
        {
            bool result=false;
            // Neither date set: the asset never expires.
            if (ExpiringAssetDate == DateTime.MinValue && RevocationDate == DateTime.MinValue)
            {
                result=false;
                return result;
            }

            if (ExpiringAssetDate == DateTime.MinValue && RevocationDate != DateTime.MinValue)
            {
                result = DateTime.Compare(RevocationDate.Date, ActualDate.Date) < 0 ? true : false;
                return result;
            }

            // Only an expiry date: expired once that day is past, ignoring time of day.
            if (ExpiringAssetDate != DateTime.MinValue && RevocationDate == DateTime.MinValue)
            {
                result = DateTime.Compare(ExpiringAssetDate.Date, ActualDate.Date) < 0 ? true : false;
                return result;
            }

            if (ExpiringAssetDate != DateTime.MinValue && RevocationDate != DateTime.MinValue)
            {
                // Both set: the earlier date decides, ordered here by full time values while the
                // day test uses dates only. Example: expiry yesterday and revocation next month
                // picks expiry, which is before today, so true. A date equal to today is not yet
                // expired, since the test is strictly less than.
                if (DateTime.Compare(ExpiringAssetDate, RevocationDate) <= 0)
                    result = DateTime.Compare(ExpiringAssetDate.Date, ActualDate.Date) < 0 ? true : false;
                else
                    result = DateTime.Compare(RevocationDate.Date, ActualDate.Date) < 0 ? true : false;
                
                return result;
            }
            return result;
        }
    }

    public class Assets: System.Collections.Generic.List<Asset>
    {
    }
}
