/*
 * Declares an empty Voucher class with no members.
 */
namespace com.obvovio.droid.agent
{
    public class Voucher
    {
    }
}
