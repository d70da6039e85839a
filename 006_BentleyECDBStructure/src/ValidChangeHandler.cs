/*
 * Handler signature for notifications that pass a plain text message.
 */
namespace Bentley.EC.DBStructure
{
    public delegate void ValidChangeHandler(object sender, string message);
}
