#!/usr/bin/env python3
"""Regenerates 009's protobuf classes from the .proto files beside this script.

Runs protoc from the Google.Protobuf.Tools package (restored by T4ProtoV1.csproj) and writes one
<Schema>.g.cs per schema into src/<Namespace>/. A type that a hand-kept file under src/ already declares
(the Account, Enums, Market and Orderrouting reflection holders, ClientMessage, ServerMessage, MarketDetails, AccountSnapshot,
AccountSnapshotMessage, CreateUDSResponse) is left out of the generated file.
"""
import glob, os, platform, re, subprocess, sys

TOOLS_VERSION = "3.23.3"
here = os.path.dirname(os.path.abspath(__file__))
src = os.path.normpath(os.path.join(here, "..", "src"))

system = {"Linux": "linux", "Darwin": "macosx", "Windows": "windows"}[platform.system()]
arch = "x64" if platform.machine().lower() in ("x86_64", "amd64", "arm64", "aarch64") else "x86"
tools = os.path.join(os.path.expanduser("~"), ".nuget", "packages", "google.protobuf.tools", TOOLS_VERSION, "tools")
protoc = os.path.join(tools, system + "_" + arch, "protoc" + (".exe" if system == "windows" else ""))

protos = sorted(os.path.relpath(p, here) for p in glob.glob(os.path.join(here, "t4", "**", "*.proto"), recursive=True))
def generated():
    return sorted(f for f in glob.glob(os.path.join(src, "**", "*.g.cs"), recursive=True)
                  if os.sep + "obj" + os.sep not in f and os.sep + "bin" + os.sep not in f)

for f in generated():
    os.remove(f)
subprocess.check_call([protoc, "-I" + tools, "-I" + here, "--csharp_out=" + src,
                       "--csharp_opt=base_namespace=T4Proto.V1,file_extension=.g.cs"] + protos, cwd=here)

# Top-level types declared by the hand-kept files.
kept = set()
for f in glob.glob(os.path.join(src, "**", "*.cs"), recursive=True):
    if f.endswith(".g.cs") or os.sep + "obj" + os.sep in f or os.sep + "bin" + os.sep in f:
        continue
    kept.update(re.findall(r"^\s*public (?:static |sealed )*(?:partial )?(?:class|enum) (\w+)", open(f, encoding="utf-8-sig").read(), re.M))

decl = re.compile(r"^  public (?:static |sealed )*(?:partial )?(?:class|enum) (\w+)")
for f in generated():
    lines = open(f, encoding="utf-8").read().split("\n")
    out, i = [], 0
    while i < len(lines):
        m = decl.match(lines[i])
        if m and m.group(1) in kept:
            while out and (out[-1].startswith("  ///") or out[-1].startswith("  [")):
                out.pop()                                  # its doc comment and attributes
            while lines[i] != "  }":
                i += 1
            i += 1
            if i < len(lines) and lines[i] == "":
                i += 1
            print("kept out of %s: %s (hand-kept file)" % (os.path.relpath(f, src), m.group(1)))
            continue
        out.append(lines[i])
        i += 1
    open(f, "w", encoding="utf-8").write("\n".join(out))
