// Example: sends one mail through DrariZa.MailTools.
// Usage: DrariZaExample.exe host:port from to subject body [attachment] [cc]
class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 5)
        {
            System.Console.WriteLine("usage: DrariZaExample host:port from to subject body [attachment] [cc]");
            return 2;
        }
        DrariZa.MailTools mail;
        try
        {
            // The constructor takes from, to, subject and body first, with the host:port from
            // args[0] in fifth place; the copy address is passed only when a seventh argument
            // exists. Constructor failures print their message and exit with 1.
            mail = new DrariZa.MailTools(args[1], args[2], args[3], args[4], args[0], pCopy: args.Length > 6 ? args[6] : null);
        }
        catch (System.Exception ex)
        {
            System.Console.WriteLine(ex.Message);
            return 1;
        }
        // An empty sixth argument skips the attachment, so a copy address can still be given
        // seventh; a refused attachment stops before sending.
        if (args.Length > 5 && args[5] != "" && !mail.Attach(args[5]))
        {
            System.Console.WriteLine(mail.LastErrorString);
            return 1;
        }
        bool ok = mail.Send();
        System.Console.WriteLine(ok ? "sent" : mail.LastErrorString);
        // Exit codes are 0 when sent, 1 on any failure and 2 for too few arguments.
        return ok ? 0 : 1;
    }
}
