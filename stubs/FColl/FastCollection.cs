// Stands in for FColl.FastCollection of the outside COM library FColl (not served). Part 019 only names the
// type in its interop declarations and calls none of its members, so the replacement declares none.
namespace FColl
{
    public interface FastCollection
    {
    }
}
