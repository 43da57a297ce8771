// RegisterCassiniExe.cs imports the namespace FinalTest and uses nothing from it.
namespace FinalTest
{
}
