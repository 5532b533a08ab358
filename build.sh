#!/usr/bin/env bash
# Builds the native stand-ins and every assembly (net48); installs nothing.
set -e
cd "$(dirname "$0")"
make -s -C stubs
dotnet build IdentityAgent.slnx -nologo -v q
