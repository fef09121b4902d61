/*
 * Declares the license queries. Four of the five take a user id and tax code, and two of those
 * also take a product guid.
 */
using System.ServiceModel;

namespace quariRa
{
    interface ILicensing
    {

        bool CheckAssetLicense(int IDutente, string CF, string guid);


        bool CheckIntermedixLicense(int IDutente, string CF);

        string CheckLicense(string prms);

        int GetCodMedCCBASIC(int IDutente, string CF);

        string GetSerialNumber(int IDutente, string CF, string guid);


    }
}
