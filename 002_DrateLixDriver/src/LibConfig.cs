// Program.cs imports this namespace, which holds no types of its own.
namespace LibConfig { }
