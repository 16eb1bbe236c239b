#!/usr/bin/env bash
# Regenerates SparkplugB.Messages.cs from SparkplugB.proto with protoc 36.2 (Google.Protobuf.Tools
# 3.36.2, fetched by a throw-away restore). SparkplugB.proto was rebuilt from the descriptor that
# SparkplugBReflection.cs embeds, and protoc's own descriptor of it is byte-for-byte the same.
# protoc also writes a reflection class: it is dropped, as the messages use SparkplugBReflection.cs.
set -euo pipefail
cd "$(dirname "$0")"
tmp=$(mktemp -d); trap 'rm -rf "$tmp"' EXIT
cat > "$tmp/p.csproj" <<'X'
<Project Sdk="Microsoft.NET.Sdk"><PropertyGroup><TargetFramework>net10.0</TargetFramework></PropertyGroup>
<ItemGroup><PackageReference Include="Google.Protobuf.Tools" Version="3.36.2" /></ItemGroup></Project>
X
dotnet restore "$tmp/p.csproj" --packages "$tmp/pkg" >/dev/null
protoc="$tmp/pkg/google.protobuf.tools/3.36.2/tools/linux_x64/protoc"; chmod +x "$protoc"
"$protoc" --proto_path=. --csharp_out="$tmp" SparkplugB.proto
awk '/Holder for reflection information/{skip=1} /#region Messages/{skip=0} !skip' \
  "$tmp/SparkplugB.cs" > SparkplugB.Messages.cs
