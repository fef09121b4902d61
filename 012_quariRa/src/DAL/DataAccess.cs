/*
 * Reads and writes user records across two databases chosen through Utils.GetConnectionString. The
 * UTENTE table in Data3 maps a fiscal code to a numeric user id and back, and holds the user type.
 * That id is the key for the Clienti and Assets rows in Data1. DataAccess builds parameterized OLE
 * DB commands and hands them to Utils, while DataAdapter turns the current reader row into a
 * Cliente or Asset. Passwords, serial numbers and product codes are encrypted with one shared key
 * on insert, and passwords and product codes are decrypted with that key on read; the DataAccess
 * query and delete methods log failures and return a default, while the insert methods let
 * exceptions reach the caller.
 */
using quariRa.Common;
using quariRa.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;

namespace quariRa.DAL
{
    internal static class DataAccess
    {
        //Su Data3
        internal static int? GetIDUtente(string CodiceFiscale)
        {
            try
            {
                // When no row matches, the scalar is null and the method falls through to return
                // null, the same result as after any logged exception.
                object _object = Utils.ExecuteScalar("Select Id_Medico From UTENTE Where CodiceFiscale=@CodiceFiscale", Utils.GetConnectionString(Utils.TipoDbCCBasic.Data3), new List<IDbDataParameter>() { new OleDbParameter("@CodiceFiscale", CodiceFiscale) });
                if (_object != null)
                {
                    // The cast expects the column to arrive as a boxed int; any other type throws,
                    // is logged below, and yields null.
                    return (int)_object;
                }
            }
            catch (Exception ex)
            {
                Utils.ErrorLogger(ex);
            }
            return null;
        }

        //Su Data3
        internal static string GetCFutente(int? IdUtente)
        {
            // A null id returns an empty string without touching the database, the same value
            // returned when no row matches or the query fails, so callers cannot tell these cases
            // apart.
            if (!IdUtente.HasValue)
            {
                return string.Empty;
            }
            try
            {
                object _object = Utils.ExecuteScalar("Select CodiceFiscale From UTENTE Where Id_Medico=@Id_Medico", Utils.GetConnectionString(Utils.TipoDbCCBasic.Data3), new List<IDbDataParameter>() { new OleDbParameter("@Id_Medico", IdUtente) });
                if (_object != null)
                {
                    return (string)_object;
                }
            }
            catch (Exception ex)
            {
                Utils.ErrorLogger(ex);
            }
            return string.Empty;
        }

        //Su Data1
        internal static Cliente GetCliente(int? IdUtente)
        {
            if (!IdUtente.HasValue)
            {
                return null;
            }

            IDataReader reader = null;
            try
            {
                // Only the first matching row is mapped; any further Clienti rows for the same id
                // are ignored.
                reader = Utils.ExecuteReader("Select * From Clienti Where IdUtente=@IdUtente", Utils.GetConnectionString(Utils.TipoDbCCBasic.Data1), new List<IDbDataParameter>() { new OleDbParameter("@IdUtente", IdUtente) });
                if (reader.Read())
                {
                    return DataAdapter.GetCliente(reader);
                }
            }
            catch (Exception ex)
            {
                Utils.ErrorLogger(ex);
            }
            finally
            {
                // The finally block runs even when the try returns from inside the if, so the
                // reader is closed on the success path, the no-row path and after an exception.
                if (reader != null && !reader.IsClosed)
                {
                    reader.Close();
                }
            }
            return null;
        }

        //Su Data3
        internal static bool IsCollaboratore(int? IdUtente)
        {
            if (!IdUtente.HasValue)
            {
                return false;
            }
            try
            {
                // Any non-zero Id_TipoMedico counts as a collaborator, e.g. 0 gives false and 2
                // gives true; a null id, a missing row or an error all give false.
                object _object = Utils.ExecuteScalar("Select Id_TipoMedico From UTENTE Where Id_Medico=@Id_Medico", Utils.GetConnectionString(Utils.TipoDbCCBasic.Data3), new List<IDbDataParameter>() { new OleDbParameter("@Id_Medico", IdUtente) });
                if (_object != null)
                {
                    return ((int)_object != 0);
                }
            }
            catch (Exception ex)
            {
                Utils.ErrorLogger(ex);
            }
            return false;
        }

        //Su Data1
        internal static bool CheckAsset(int IdUtente, string pCode)
        {
            IDataReader reader = null;
            try
            {
                // The product code is compared only after decrypting each row, so every asset of
                // the user is fetched and rows are read until the first match or the end of the
                // set.
                reader = Utils.ExecuteReader("Select * From Assets Where IdUtente=@IdUtente", Utils.GetConnectionString(Utils.TipoDbCCBasic.Data1), new List<IDbDataParameter>() { new OleDbParameter("@IdUtente", IdUtente) });
                while (reader.Read())
                {
                    Asset Asset = DataAdapter.GetAsset(reader);
                    // pCode is compared in plain text against the decrypted stored code, using
                    // ordinal, case-sensitive string equality.
                    if (Crypto.DecryptStringAES(Asset.ProductCode, "ENCRYPTION_KEY_PLACEHOLDER") == pCode)
                    {
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                Utils.ErrorLogger(ex);
            }
            finally
            {
                if (reader != null && !reader.IsClosed)
                {
                    reader.Close();
                }
            }
            return false;
        }

        //Su Data1
        internal static Asset GetAsset(int IdUtente, string pCode)
        {
            IDataReader reader = null;
            try
            {
                // Same scan as CheckAsset, but the first matching Asset is returned with
                // ProductCode still encrypted, as DataAdapter.GetAsset left it; expiry is not
                // checked here.
                reader = Utils.ExecuteReader("Select * From Assets Where IdUtente=@IdUtente", Utils.GetConnectionString(Utils.TipoDbCCBasic.Data1), new List<IDbDataParameter>() { new OleDbParameter("@IdUtente", IdUtente) });
                while (reader.Read())
                {
                    Asset Asset = DataAdapter.GetAsset(reader);
                    if (Crypto.DecryptStringAES(Asset.ProductCode, "ENCRYPTION_KEY_PLACEHOLDER") == pCode)
                    {
                        return Asset;
                    }
                }
            }
            catch (Exception ex)
            {
                Utils.ErrorLogger(ex);
            }
            finally
            {
                if (reader != null && !reader.IsClosed)
                {
                    reader.Close();
                }
            }
            return null;
        }

        //Su Data1
        internal static Asset GetAsset(string pCode)
        {
            IDataReader reader = null;
            try
            {
                // No user filter: the whole Assets table is read, so the cost grows with every
                // user's assets.
                reader = Utils.ExecuteReader("Select * From Assets", Utils.GetConnectionString(Utils.TipoDbCCBasic.Data1), null);
                while (reader.Read())
                {
                    Asset Asset = DataAdapter.GetAsset(reader);
                    // Both conditions must hold, so an expired asset with the right code is
                    // skipped and the scan continues, letting a later non-expired row with the
                    // same code be returned instead.
                    if (Crypto.DecryptStringAES(Asset.ProductCode, "ENCRYPTION_KEY_PLACEHOLDER") == pCode && !Asset.IsExpired())
                    {
                        return Asset;
                    }
                }
            }
            catch (Exception ex)
            {
                Utils.ErrorLogger(ex);
            }
            finally
            {
                if (reader != null && !reader.IsClosed)
                {
                    reader.Close();
                }
            }
            return null;
        }

        //Su Data1
        internal static void SaveCliente(AttivazioneModel ModelAttivazione)
        {
            // OLE DB binds parameters by position, so the Param.Add calls below must stay in the
            // same order as these placeholders.
            string commandText = $@"INSERT INTO Clienti 
                                        (IdUtente, IdCliente, PasswordCliente, TipoCliente, Regione, BetaW) 
                                        VALUES 
                                        (@IdUtente, @IdCliente, @PasswordCliente, @TipoCliente, @Regione, @BetaW)";
            List<IDbDataParameter> Param = new List<IDbDataParameter>();
            // The key comes from cliente.InternalId, while type, region and BetaW come from
            // Assets.Cliente, so both parts of the model must be filled before calling; with no
            // try/catch, insert errors propagate.
            Param.Add(new OleDbParameter("@IdUtente", ModelAttivazione.cliente.InternalId));
            Param.Add(new OleDbParameter("@IdCliente", ModelAttivazione.cliente.UserName));
            // DataAdapter.GetCliente decrypts this with the same key, so changing the key here
            // breaks reading existing rows.
            Param.Add(new OleDbParameter("@PasswordCliente", Crypto.EncryptStringAES(ModelAttivazione.cliente.Password, "ENCRYPTION_KEY_PLACEHOLDER")));
            Param.Add(new OleDbParameter("@TipoCliente", ModelAttivazione.Assets.Cliente.TipoCliente));
            Param.Add(new OleDbParameter("@Regione", ModelAttivazione.Assets.Cliente.Regione));
            Param.Add(new OleDbParameter("@BetaW", ModelAttivazione.Assets.Cliente.BetaW));
            Utils.ExecuteNonQuery(commandText, Utils.GetConnectionString(Utils.TipoDbCCBasic.Data1), Param);
        }

        //Su Data1
        internal static void SaveAssets(AttivazioneModel ModelAttivazione)
        {
            // Each asset is inserted on its own with no transaction, so an exception on one leaves
            // the earlier ones already written; InternalId.Value throws if the id is null.
            foreach(UserManager.Asset tmpAsset in ModelAttivazione.Assets.Assets)
            {
                SaveAsset(ModelAttivazione.cliente.InternalId.Value, tmpAsset);
            }
        }

        //Su Data1
        internal static void SaveAsset(int IdUtente, UserManager.Asset Asset)
        {
            // Assets lacking a serial number or product code are silently skipped rather than
            // rejected; Description is not checked and may be empty.
            if (Asset==null || string.IsNullOrEmpty(Asset.SerialNumber) || string.IsNullOrEmpty(Asset.ProductCode))
            {
                return;
            }

            string commandText = $@"INSERT INTO Assets 
                                        (IdUtente, SerialNumber, ProductCode, Description, ExpiringAssetDate, ExpiringServiceDate, RevocationDate) 
                                        VALUES 
                                        (@IdUtente, @SerialNumber, @ProductCode, @Description, @ExpiringAssetDate, @ExpiringServiceDate, @RevocationDate)";
            List<IDbDataParameter> Param = new List<IDbDataParameter>();
            Param.Add(new OleDbParameter("@IdUtente", IdUtente));
            // Serial number and product code are encrypted before storage, which is why the lookup
            // methods above decrypt each row instead of filtering in SQL.
            Param.Add(new OleDbParameter("@SerialNumber", Crypto.EncryptStringAES(Asset.SerialNumber, "ENCRYPTION_KEY_PLACEHOLDER")));
            Param.Add(new OleDbParameter("@ProductCode", Crypto.EncryptStringAES(Asset.ProductCode, "ENCRYPTION_KEY_PLACEHOLDER")));
            Param.Add(new OleDbParameter("@Description", Asset.Description));
            // A missing date is sent as DBNull.Value because ADO.NET treats a null parameter value
            // as unset rather than as SQL NULL; the same pattern repeats for the other two dates.
            if (!Asset.ExpiringAssetDate.HasValue)
            {
                Param.Add(new OleDbParameter("@ExpiringAssetDate", DBNull.Value));
            }
            else
            {
                Param.Add(new OleDbParameter("@ExpiringAssetDate", Asset.ExpiringAssetDate));
            }
            if (!Asset.ExpiringServiceDate.HasValue)
            {
                Param.Add(new OleDbParameter("@ExpiringServiceDate", DBNull.Value));
            }
            else
            {
                Param.Add(new OleDbParameter("@ExpiringServiceDate", Asset.ExpiringServiceDate));
            }
            if (!Asset.RevocationDate.HasValue)
            {
                Param.Add(new OleDbParameter("@RevocationDate", DBNull.Value));
            }
            else
            {
                Param.Add(new OleDbParameter("@RevocationDate", Asset.RevocationDate));
            }
            Utils.ExecuteNonQuery(commandText, Utils.GetConnectionString(Utils.TipoDbCCBasic.Data1), Param);
        }

        //Su Data1
        internal static void DeleteAllAssets(int? IdUtente)
        {
            if (!IdUtente.HasValue)
            {
                return;
            }
            try
            {
                // A null id is a no-op and failures are only logged, so callers are not told
                // whether any rows were deleted.
                Utils.ExecuteNonQuery("Delete * From Assets Where IdUtente=@IdUtente", Utils.GetConnectionString(Utils.TipoDbCCBasic.Data1), new List<IDbDataParameter>() { new OleDbParameter("@IdUtente", IdUtente) });
            }
            catch (Exception ex)
            {
                Utils.ErrorLogger(ex);
            }
        }

        //Su Data1
        internal static void DeleteCliente(int? IdUtente)
        {
            if (!IdUtente.HasValue)
            {
                return;
            }
            try
            {
                // Same contract as DeleteAllAssets but on Clienti; the Assets rows for the id stay
                // unless DeleteAllAssets is also called.
                Utils.ExecuteNonQuery("Delete * From Clienti Where IdUtente=@IdUtente", Utils.GetConnectionString(Utils.TipoDbCCBasic.Data1), new List<IDbDataParameter>() { new OleDbParameter("@IdUtente", IdUtente) });
            }
            catch (Exception ex)
            {
                Utils.ErrorLogger(ex);
            }
        }
    }

    /// <summary>
    /// Maps the current row of a reader that the caller has already advanced with Read; the caller
    /// also owns closing the reader.
    /// </summary>
    public static class DataAdapter
    {
        internal static Asset GetAsset(IDataReader reader)
        {
            // Column values are copied as stored, so ProductCode and SerialNumber stay encrypted
            // and callers decrypt what they need.
            Asset Asset = new Asset()
            {
                SerialNumber = Utils.GetValueOrDefault<string>(reader, "SerialNumber"),
                ProductCode = Utils.GetValueOrDefault<string>(reader, "ProductCode"),
                Description = Utils.GetValueOrDefault<string>(reader, "Description"),
                ExpiringAssetDate = Utils.GetValueOrDefault<DateTime>(reader, "ExpiringAssetDate"),
                ExpiringServiceDate = Utils.GetValueOrDefault<DateTime>(reader, "ExpiringServiceDate"),
                RevocationDate = Utils.GetValueOrDefault<DateTime>(reader, "RevocationDate")
            };
            return Asset;
        }

        internal static Cliente GetCliente(IDataReader reader)
        {
            // Only IdCliente and PasswordCliente are read; the TipoCliente, Regione and BetaW
            // values written by SaveCliente are not mapped back.
            Cliente cliente = new Cliente()
            {
                UserName = Utils.GetValueOrDefault<string>(reader, "IdCliente"),
            };
            string pPassword = Utils.GetValueOrDefault<string>(reader, "PasswordCliente");
            // Reverses the encryption done in SaveCliente, so the returned Cliente holds the plain
            // password.
            cliente.Password = Crypto.DecryptStringAES(pPassword, "ENCRYPTION_KEY_PLACEHOLDER");
            return cliente;
        }
    }
}
