// Namespaces that the files name in a using and that hold nothing they use.
namespace ObraBex.TTSModel { }
