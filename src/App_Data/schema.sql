-- The site's SQLite database: the tables of Mono's membership and profile providers, then the site's own.
-- Mono's providers read every date, so each has a default.
CREATE TABLE Users (pId Char(36) PRIMARY KEY, Username Varchar(255) NOT NULL, ApplicationName Varchar(255) NOT NULL,
  Email Varchar(128), Comment Varchar(128), Password Varchar(255) NOT NULL, PasswordQuestion Varchar(255),
  PasswordAnswer Varchar(255), IsApproved Boolean NOT NULL DEFAULT 1,
  LastActivityDate Timestamp DEFAULT CURRENT_TIMESTAMP, LastLoginDate Timestamp DEFAULT CURRENT_TIMESTAMP,
  LastPasswordChangedDate Timestamp DEFAULT CURRENT_TIMESTAMP, CreationDate Timestamp DEFAULT CURRENT_TIMESTAMP,
  IsLockedOut Boolean NOT NULL DEFAULT 0, LastLockedOutDate Timestamp DEFAULT CURRENT_TIMESTAMP,
  FailedPasswordAttemptCount Integer NOT NULL DEFAULT 0, FailedPasswordAttemptWindowStart Timestamp DEFAULT CURRENT_TIMESTAMP,
  FailedPasswordAnswerAttemptCount Integer NOT NULL DEFAULT 0, FailedPasswordAnswerAttemptWindowStart Timestamp DEFAULT CURRENT_TIMESTAMP);
CREATE TABLE Profiles (pId Char(36) PRIMARY KEY, Username Varchar(255) NOT NULL, ApplicationName Varchar(255) NOT NULL,
  IsAnonymous Boolean NOT NULL DEFAULT 0, LastActivityDate Timestamp DEFAULT CURRENT_TIMESTAMP,
  LastUpdatedDate Timestamp DEFAULT CURRENT_TIMESTAMP);
CREATE TABLE ProfileData (pId Char(36) PRIMARY KEY, Profile Char(36) NOT NULL, Name Varchar(255) NOT NULL,
  ValueString Text, ValueBinary Blob);
CREATE TABLE Submissions (SubmissionID Integer PRIMARY KEY, UserID Char(36) NOT NULL, CartID Integer NOT NULL,
  Email Text, POBox Text, FirstName Text, LastName Text, Address Text, City Text, StProv Text, PostalCode Text,
  Phone Text, VehicleYear Text, VehicleMake Text, VehicleModel Text, TireModel Text, TireSize Text,
  DocumentSubmitMethodType Text, ObsaliaPromotionNumber Text, SoccerLeagueName Text, SoccerRebateCode Text);
CREATE TABLE AdImpressions (AdImpressionID Integer PRIMARY KEY, AdID Integer NOT NULL, UserName Text NOT NULL,
  PageUrl Text, ImageName Text, Views Integer NOT NULL, Clicks Integer NOT NULL,
  CreateDate Timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP);
