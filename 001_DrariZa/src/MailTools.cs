/*
 * Builds one SMTP mail in the constructor, which creates both the message and the client, then
 * lets callers change the subject, body, recipients and attachments before calling Send. The
 * constructor rethrows failures as a new exception carrying a reworded message. Attach and Send
 * instead catch failures, store them in the LastError fields with code -1 and return false. Send
 * disposes the message by default, so every other change must come before it.
 */
namespace DrariZa {
    public class MailTools
    {
        System.Net.Mail.MailMessage message;
        System.Net.Mail.SmtpClient server;
        
        // les informations de l'erreur eventuelle
        public string LastErrorString;
        public int LastErrorCode;
        public string LastErrorSource;

        // Créé le mail
        public MailTools(string pFrom, string pTo, string pSubject, string pBody, string pServerSMTP, string pLoginSMTP = "", string pPassSMTP = "", bool pFormatHTML = false, string pCopy = null, bool pUseSSL = false)
        {
            try
            {
                // le message
                message = new System.Net.Mail.MailMessage(pFrom, System.Convert.ToString(string.IsNullOrEmpty(pTo) ? (object)pFrom : (object)pTo), pSubject, pBody);
                // A CC made only of blanks is ignored rather than passed to CC.Add.
                if (pCopy != null && pCopy.Trim() != "") message.CC.Add(pCopy);
                message.IsBodyHtml = pFormatHTML;

                // Le serveur SMTP
                if( pServerSMTP.Contains( ":" ) ) 
                    server = new System.Net.Mail.SmtpClient( pServerSMTP.Substring( 0, pServerSMTP.IndexOf( ":" ) ), System.Convert.ToInt32( pServerSMTP.Substring( pServerSMTP.IndexOf( ":" ) + 1 ) ) );
                else
                    server = new System.Net.Mail.SmtpClient( pServerSMTP );
                // Activation du SSL ( pour le SMTP )
                if (pUseSSL)
                {
                    server.EnableSsl = pUseSSL;
                    // This replaces the callback for the whole process, not just this client. It
                    // accepts only certificates with no policy errors.
                    System.Net.ServicePointManager.ServerCertificateValidationCallback = myCertificateValidation;
                }

                // Without a login, an empty NetworkCredential is set rather than leaving
                // Credentials unset.
                if (!string.IsNullOrEmpty(pLoginSMTP))
                    server.Credentials = new System.Net.NetworkCredential(pLoginSMTP, pPassSMTP);
                else
                    server.Credentials = new System.Net.NetworkCredential();
            }
            catch (System.Exception ex)
            {
                // The cases match the exact French framework text, so under another UI language
                // every error falls to the default case.
                switch (ex.Message)
                {
                    case "Le paramètre 'from' ne peut pas être une chaîne vide.\r\nNom du paramètre\u00A0: from":
                        LastErrorString = "L'expéditeur du mail n'est pas renseigné.";
                        break;
                    case "La chaîne spécifiée n'est pas de la forme requise pour une adresse de messagerie.":
                        // The sender, recipient and optional CC are appended so the caller can see
                        // which address was rejected.
                        LastErrorString = ex.Message + "\r\nExpéditeur : " + pFrom + "\r\nDestinataire : " + pTo;
                        if (pCopy != null)
                            LastErrorString = LastErrorString + "\r\nCC : " + pCopy;
                        break;
                    default:
                        // on construit l'information d'erreur
                        LastErrorString = ex.Message;
                        break;
                }
                // on lève l'erreur à nouveau
                throw new System.Exception(LastErrorString);
            }
        }

        bool myCertificateValidation(object sender, System.Security.Cryptography.X509Certificates.X509Certificate cert, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors Errors)
        {
            return Errors == System.Net.Security.SslPolicyErrors.None;
        }

        public void SetSubject(string pSubject)
        {
            message.Subject = pSubject;
        }

        public void SetBody(string pBody)
        {
            message.Body = pBody;
        }

        /// <summary>
        /// Failures such as a missing file return false and fill the LastError fields instead of
        /// throwing.
        /// </summary>
        public bool Attach(string pfilename)
        {
            try
            {
                var oAttachment = new System.Net.Mail.Attachment(pfilename);
                message.Attachments.Add(oAttachment);
                return true;
            }
            catch (System.Exception ex)
            {
                LastErrorSource = ex.Source;
                LastErrorString = ex.Message;
                LastErrorCode = -1;
                return false;
            }
        }

        /// <summary>
        /// With pReset, the To list is cleared first, removing the recipient set by the constructor
        /// too.
        /// </summary>
        public void AddRecipient(string pEmailAddress, bool pReset = false)
        {
            if (pReset) message.To.Clear() ;
            message.To.Add(pEmailAddress);
        }

        
        public void AddCC( string pEmailAddress, bool pReset = false)
        {
            if( pReset ) message.CC.Clear() ;
            message.CC.Add( pEmailAddress );
        }
        
        public void AddBCC(string pEmailAddress, bool pReset = false)
        {
            if (pReset) message.Bcc.Clear();
            message.Bcc.Add(pEmailAddress) ;
        }
        public bool Send(bool pAutoDispose = true)
        {
            try
            {
                // 5 * 60 * 1000 = 300000 ms, a five-minute limit on the send.
                server.Timeout = 5 * 60 * 1000;
                server.Send(message);
                // After a successful send with disposal, message is null, so any later call to the
                // setters, Add methods or Send needs a new instance.
                if (pAutoDispose)
                {
                    message.Dispose();
                    message = null ;
                }
                return true ;
            }
            catch (System.Exception ex)
            {
                LastErrorSource = ex.Source;
                LastErrorString = ex.Message;
                LastErrorCode = -1;
                // On failure the message is disposed, but the field is not set to null.
                if (pAutoDispose) message.Dispose() ;
                return false ;
            }
        }
        public void Release()
        {
            // Because the field is set to null afterwards, a second call does nothing.
            if( message != null )
            {
                if( message.Attachments != null ) message.Attachments.Dispose() ;
                message.Dispose() ;
                message = null ;
            }
        }
    }
}
