.assembly extern mscorlib {}
.assembly Low {}
.namespace Low
{
  .class public Greeter
  {
    .method public static string Word() { ldstr "low" ret }
  }
}
