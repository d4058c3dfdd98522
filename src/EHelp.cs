// Named by using lines in the engine's files; nothing in them is used yet.
namespace EHelp
{
}

namespace GameHelp
{
}
