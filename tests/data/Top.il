.assembly extern mscorlib {}
.assembly extern Mid {}
.assembly Top {}
.method static void Main() { .entrypoint call void [Mid]Mid.Greeter::Hello() ret }
