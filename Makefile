MF := stubs/mf
export LD_LIBRARY_PATH := $(CURDIR)/$(MF):$(LD_LIBRARY_PATH)
export PATH := $(CURDIR)/stubs:$(PATH)

.PHONY: test run
test: $(MF)/libmfplat.so $(MF)/libmfreadwrite.so
	dotnet test tests

run: $(MF)/libmfplat.so $(MF)/libmfreadwrite.so
	dotnet build src
	cd src/bin/Debug/net48 && mono MFSourceReader.exe

$(MF)/%.so: $(MF)/mf.c
	gcc -shared -fPIC -O2 -Wall -o $@ $<
