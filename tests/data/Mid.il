.assembly extern mscorlib {}
.assembly extern Low {}
.assembly Mid {}
.namespace Mid
{
  .class public Greeter
  {
    .method public static void Hello()
    {
      ldstr "Hello from Mid and "
      call string [Low]Low.Greeter::Word()
      call string [mscorlib]System.String::Concat(string, string)
      call void [mscorlib]System.Console::WriteLine(string)
      ret
    }
  }
}
