// Stand-in for the CRM's data-access library (MaAccessLib): the account record type, only as a
// binding source type (004's EntitiesDlg).
namespace MaAccessLib
{
    public class Account
    {
    }
}
